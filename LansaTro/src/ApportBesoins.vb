' Holds two sets of single-precision values built on ListeApportsBesoins: one set for intakes and
' one for requirements. Each property backed by a private field compares the new value with
' IsEquals. Only when they differ does it store the value and call OnPropertyChanged with the
' property's own name, so listeners get one notification per real change. Both classes clone
' themselves by copying every field and then giving the copy its own SystemeProteique when one is
' set.
Imports System.Data.SqlServerCe

''' <summary>
''' Intake-side figures. Concentres is clamped at zero, while MOND, BalProRu, CC, CorrdMO and
''' EcartPMS accept any value, including negatives.
''' </summary>
Public Class ApportsCalcul
    Inherits ListeApportsBesoins
    Implements ICloneable

#Region "Propriétés"
#Region "Propriétés privées"
    Private _concentres As Single
    Private _MOND As Single
    Private _BalProRu As Single
    Private _CC As Single
    Private _corrdMO As Single
    Private _ecartPMS As Single
#End Region

#Region "Propriétés publiques"
    Public Property Concentres As Single
        Get
            Return _concentres
        End Get
        Set(value As Single)
            If Not IsEquals(_concentres, value) Then
                ' A negative input is stored as 0, so -2.5 becomes 0. The comparison above uses
                ' the unclamped value, so assigning -2.5 while 0 is already stored still reaches
                ' OnPropertyChanged.
                _concentres = Math.Max(value, 0)
                ' The string passed is the property's own name and has to be kept in step by hand
                ' if the property is renamed.
                OnPropertyChanged("Concentres")
            End If
        End Set
    End Property

    Public Property MOND As Single
        Get
            Return _MOND
        End Get
        Set(value As Single)
            If Not IsEquals(_MOND, value) Then
                _MOND = value
                OnPropertyChanged("MOND")
            End If
        End Set
    End Property

    Public Property BalProRu As Single
        Get
            Return _BalProRu
        End Get
        Set(value As Single)
            If Not IsEquals(_BalProRu, value) Then
                _BalProRu = value
                OnPropertyChanged("BalProRu")
            End If
        End Set
    End Property

    Public Property CC As Single
        Get
            Return _CC
        End Get
        Set(value As Single)
            If Not IsEquals(_CC, value) Then
                _CC = value
                OnPropertyChanged("CC")
            End If
        End Set
    End Property

    Public Property CorrdMO As Single
        Get
            Return _corrdMO
        End Get
        Set(value As Single)
            If Not IsEquals(_corrdMO, value) Then
                _corrdMO = value
                OnPropertyChanged("CorrdMO")
            End If
        End Set
    End Property

    Public Property EcartPMS As Single
        Get
            Return _ecartPMS
        End Get
        Set(value As Single)
            If Not IsEquals(_ecartPMS, value) Then
                _ecartPMS = value
                OnPropertyChanged("EcartPMS")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These two are auto-implemented, so unlike the properties above, assigning them never calls
    ''' OnPropertyChanged.
    ''' </summary>
    Public Property DMO_ration As Single
    Public Property valeurMMSansMineral As Single

#End Region
#End Region

#Region "Constructeur"
    Sub New()

    End Sub
#End Region

#Region "Méthodes génériques"
    ''' <summary>
    ''' Overloads hides the inherited Clone with the same signature. MemberwiseClone copies every
    ''' field, so value fields are duplicated and reference fields stay shared until one is replaced
    ''' below.
    ''' </summary>
    Public Overloads Function Clone() As Object Implements System.ICloneable.Clone
        Dim objetClone As ApportsCalcul = DirectCast(Me.MemberwiseClone, ApportsCalcul)
        If Not IsNothing(Me.SystemeProteique) Then
            ' Gives the copy its own SystemeProteique, so changes to one object's protein system
            ' do not reach the other. DirectCast throws InvalidCastException if that Clone returns
            ' anything other than a SystemeProteiqueCalcul.
            objetClone.SystemeProteique = DirectCast(Me.SystemeProteique.Clone, SystemeProteiqueCalcul)
        End If
        Return objetClone
    End Function

#End Region
End Class

''' <summary>
''' Requirement-side figures. PPasOpti and CaPasOpti are clamped at zero, while MSTI_ML and MSFI are
''' stored exactly as given.
''' </summary>
Public Class BesoinsCalcul
    Inherits ListeApportsBesoins
    Implements ICloneable


#Region "Propriétés privées"
    Private _MSTI_ML As Single
    Private _PPasOpti As Single
    Private _CaPasOpti As Single
    Private _msfi As Single

#End Region

#Region "Propriétés publiques"
    Public Property MSTI_ML As Single
        Get
            Return _MSTI_ML
        End Get
        Set(value As Single)
            If Not IsEquals(_MSTI_ML, value) Then
                _MSTI_ML = value
                OnPropertyChanged("MSTI_ML")
            End If
        End Set
    End Property
    Public Property PPasOpti As Single
        Get
            Return _PPasOpti
        End Get
        Set(value As Single)
            If Not IsEquals(_PPasOpti, value) Then
                ' Negative values become 0, so -1 is stored as 0. CaPasOpti below follows the same
                ' rule.
                _PPasOpti = Math.Max(value, 0)
                OnPropertyChanged("PPasOpti")
            End If
        End Set
    End Property

    Public Property CaPasOpti As Single
        Get
            Return _CaPasOpti
        End Get
        Set(value As Single)
            If Not IsEquals(_CaPasOpti, value) Then
                _CaPasOpti = Math.Max(value, 0)
                OnPropertyChanged("CaPasOpti")
            End If
        End Set
    End Property

    Public Property MSFI As Single
        Get
            Return _msfi
        End Get
        Set(value As Single)
            If Not IsEquals(_msfi, value) Then
                _msfi = value
                OnPropertyChanged("MSFI")
            End If
        End Set
    End Property


#End Region

#Region "Constructeur"
    Public Sub New()

    End Sub
#End Region

#Region "Méthodes génériques"
    ''' <summary>
    ''' Follows the same steps as ApportsCalcul.Clone: a shallow copy first, then a separate
    ''' SystemeProteique when one is present. When it is Nothing, the copy keeps Nothing.
    ''' </summary>
    Public Overloads Function Clone() As Object Implements System.ICloneable.Clone
        Dim objetClone As BesoinsCalcul = DirectCast(Me.MemberwiseClone, BesoinsCalcul)
        If Not IsNothing(Me.SystemeProteique) Then
            objetClone.SystemeProteique = DirectCast(Me.SystemeProteique.Clone, SystemeProteiqueCalcul)
        End If
        Return objetClone
    End Function

#End Region
End Class
