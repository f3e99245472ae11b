' Holds a read-only summary of one product as it appears in a list. It carries the product's id,
' name, regional/obsolete/mineral-carte flags and optional recipe code. The product's level is
' read from its id, and LocationTxt turns that level into a one-letter code. Because every field
' is ReadOnly, instances never change after construction. A shallow Clone therefore behaves like a
' full copy, and EstIdentique compares two snapshots field by field.
Namespace Produits.Model
Public Class ProduitSnapshot
    Implements ICloneable

    ''' <summary>
    ''' The id also carries the location that Location and LocationTxt expose.
    ''' </summary>
    Private ReadOnly _codeProduit As Id

    Private ReadOnly _nom As String

    Private ReadOnly _regional As Boolean

    Private ReadOnly _obsolete As Boolean

    Private ReadOnly _mineral_carte As Boolean

    ''' <summary>
    ''' Nullable, because a product may have no recipe code.
    ''' </summary>
    Private ReadOnly _codeRecette As Integer?
    Public ReadOnly Property CodeProduit As Id
        Get
            Return _codeProduit
        End Get

    End Property

    Public ReadOnly Property Nom As String
        Get
            Return _nom
        End Get

    End Property

    Public ReadOnly Property Regional As Boolean
        Get
            Return _regional
        End Get

    End Property
    Public ReadOnly Property Obsolete As Boolean
        Get
            Return _obsolete
        End Get

    End Property

    Public ReadOnly Property Mineral_carte As Boolean
        Get
            Return _mineral_carte
        End Get
    End Property

    Public ReadOnly Property CodeRecette As Integer?
        Get
            Return _codeRecette
        End Get
    End Property

    Public ReadOnly Property Location As Location
        Get
            Return _codeProduit.Location
        End Get
    End Property

    ''' <summary>
    ''' ELEVEUR and any unlisted location both give "T". For example, a MONDIAL product shows "M",
    ''' while a location outside the four cases shows "T".
    ''' </summary>
    Public ReadOnly Property LocationTxt As String
        Get
            Select Case _codeProduit.Location
                Case Location.ELEVEUR
                    Return "T"
                Case Location.REGIONAL
                    Return "R"
                Case Location.NATIONAL
                    Return "N"
                Case Location.MONDIAL
                    Return "M"
                Case Else
                    Return "T"
            End Select
        End Get
    End Property
    Public Sub New(codeProduit As Id,
                    nom As String,
                   regional As Boolean,
                   obsolete As Boolean,
                   mineralCarte As Boolean,
                   codeRecette As Integer?)

        _codeProduit = codeProduit
        _nom = nom
        _regional = regional
        _obsolete = obsolete
        _mineral_carte = mineralCarte
        _codeRecette = codeRecette
    End Sub
    ''' <summary>
    ''' All six stored fields must match. Location needs no separate check because it comes from the
    ''' compared id.
    ''' </summary>
    Friend Function EstIdentique(origine As ProduitSnapshot) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsEquals(_codeProduit, origine.CodeProduit) Then Return False
        If Not IsEquals(_nom, origine.Nom) Then Return False
        If Not IsEquals(_regional, origine.Regional) Then Return False
        If Not IsEquals(_obsolete, origine.Obsolete) Then Return False
        If Not IsEquals(_mineral_carte, origine.Mineral_carte) Then Return False
        If Not IsEquals(_codeRecette, origine.CodeRecette) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' A shallow copy is enough because no field can be reassigned after construction.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Class
End Namespace
