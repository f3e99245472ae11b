' Formule holds one formula's data: integer codes, a name, a presentation, an obsolete flag, its
' mixes, an optional usage quantity and a product code. It can be shallow-copied through
' ICloneable and ordered through IComparable. Every property is a plain field wrapper with no
' checks, so any value, including Nothing, is stored as given.
Imports System.Collections.Generic

Namespace Evremex
Namespace Model
Public Class Formule
    Implements ICloneable, IComparable(Of Formule)

    Private _codeFormule As Integer
    Property CodeFormule() As Integer
        Get
            Return _codeFormule
        End Get
        Set(ByVal Value As Integer)
            _codeFormule = Value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so "no previous formula" is Nothing rather than 0, unlike CodeFormule, which
    ''' defaults to 0.
    ''' </summary>
    Private _codeFormuleAvant As Integer?
    Property CodeFormuleAvant() As Integer?
        Get
            Return _codeFormuleAvant
        End Get
        Set(ByVal Value As Integer?)
            _codeFormuleAvant = Value
        End Set
    End Property

    Private _codeBase As Integer
    Property CodeBase() As Integer
        Get
            Return _codeBase
        End Get
        Set(ByVal Value As Integer)
            _codeBase = Value
        End Set
    End Property

    Private _codePresentation As Integer
    Property CodePresentation() As Integer
        Get
            Return _codePresentation
        End Get
        Set(ByVal Value As Integer)
            _codePresentation = Value
        End Set
    End Property

    Private _nom As String
    Property Nom() As String
        Get
            Return _nom
        End Get
        Set(ByVal Value As String)
            _nom = Value
        End Set
    End Property

    Private _Presentation As Presentation
    Property Presentation() As Presentation
        Get
            Return _Presentation
        End Get
        Set(ByVal Value As Presentation)
            _Presentation = Value
        End Set
    End Property

    Private _obsolete As Boolean
    Property Obsolete() As Boolean
        Get
            Return _obsolete
        End Get
        Set(ByVal Value As Boolean)
            _obsolete = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing: neither constructor creates the list, so a caller must assign one before
    ''' adding mixes.
    ''' </summary>
    Private _listeMixes As List(Of Mix)
    Property ListeMixes() As List(Of Mix)
        Get
            Return _listeMixes
        End Get
        Set(ByVal Value As List(Of Mix))
            _listeMixes = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until assigned, which tells an unset usage quantity apart from a value of 0.
    ''' </summary>
    Private _modeEmploi As Single?
    Property ModeEmploi() As Single?
        Get
            Return _modeEmploi
        End Get
        Set(ByVal Value As Single?)
            _modeEmploi = Value
        End Set
    End Property

    Private _codeProduit As String
    ''' <summary>
    ''' codes cristal mix correspondant aux formules evremex
    ''' ces codes sont stockés dans la table tcai_produit (en général 35 produits pour 45 formules)
    ''' </summary>
    Property CodeProduit() As String
        Get
            Return _codeProduit
        End Get
        Set(ByVal Value As String)
            _codeProduit = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default: integers 0, nullable values and references Nothing,
    ''' Obsolete False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only these four fields are set; CodeFormuleAvant, CodePresentation, Presentation,
    ''' ListeMixes, ModeEmploi and CodeProduit keep their defaults.
    ''' </summary>
    Public Sub New(codeFormule As Integer, codeBase As Integer, nom As String, obsolete As Boolean)
        _codeFormule = codeFormule
        _codeBase = codeBase
        _nom = nom
        _obsolete = obsolete
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is shallow, so the clone shares the same ListeMixes list and
        ' Presentation object, and adding a mix through the clone also changes the original's
        ' list.
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Compares CodeFormule first, then CodeBase when CodeFormule is equal.
    ''' A Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(ByVal other As Formule) As Integer Implements IComparable(Of Formule).CompareTo
        ' Example: comparing (CodeFormule 3, CodeBase 7) with (3, 2) gives 0 here, then a positive
        ' result from CodeBase, so the first sorts after the second; Nom and the other fields
        ' never affect the order.
        Dim result As Integer = CodeFormule.CompareTo(other.CodeFormule)
        If result <> 0 Then Return result
        Return CodeBase.CompareTo(other.CodeBase)
    End Function
End Class
End Namespace
End Namespace
