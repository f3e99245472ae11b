' Maps one PRODUIT_TYPE_FOURRAGE row for LINQ to SQL, keyed on product, user, the user's region
' and forage type codes together. SetCodeProduit fills the product key and SetCodeEntite fills
' both user keys with base constants, each overriding a ProduitCommunTypeFourrage hook. The only
' association is TypeFourrageX; the user codes are plain columns with no navigation property.
Imports System.Data.Linq.Mapping

<Table(Name:="PRODUIT_TYPE_FOURRAGE")> _
Public Class ProduitTypeFourrage
    Inherits ProduitCommunTypeFourrage

#Region "CONSTRUCTEURS"
    Public Sub New()
    End Sub
#End Region

#Region "METHODES"
    Public Overrides Sub SetCodeProduit(codeProduit As Integer)
        ' Passes through the setter, so a changed product code raises PropertyChanged.
        Me.Code_produit = codeProduit
    End Sub

    Public Overrides Sub SetCodeEntite()
        ' Both user key parts are pinned to base constants, so each row produced this way carries
        ' the same user and region pair.
        Me.Code_user = Declarations.CODE_TECHNICIEN_BASE
        Me.Code_region_user = Declarations.CODE_REGION_BASE
    End Sub
#End Region

#Region "PROPRIETES"
    ''' <summary>
    ''' Four IsPrimaryKey columns form the composite key; Storage lets LINQ to SQL bypass these
    ''' setters.
    ''' </summary>
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit As Integer
        Get
            Return Me._Code_produit
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._Code_produit, value) Then
                Me._Code_produit = value

                Me.OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            ' Skips both the assignment and the notification when IsEquals reports no change.
            If Not FunctionsApplication.IsEquals(Me._Code_user, value) Then
                Me._Code_user = value

                Me.OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._Code_region_user, value) Then
                Me._Code_region_user = value

                Me.OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_type_fourrage", IsPrimaryKey:=True)> _
    Public Overrides Property Code_type_fourrage As Integer
        Get
            Return Me._Code_type_fourrage
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._Code_type_fourrage, value) Then
                Me._Code_type_fourrage = value

                Me.OnPropertyChanged("Code_type_fourrage")
            End If
        End Set
    End Property

    <Association(ThisKey:="Code_type_fourrage", Storage:="_TypeFourrageX")> _
    Public Property TypeFourrageX As TypeFourrage
        Get
            Return Me._TypeFourrageX.Entity
        End Get
        Set(value As TypeFourrage)
            ' Writes the forage type key directly into the field, without PropertyChanged: a
            ' TypeFourrage of code 4 makes _Code_type_fourrage 4. A Nothing value leaves the last
            ' key untouched.
            Me._TypeFourrageX.Entity = value

            If Not IsNothing(value) Then
                Me._Code_type_fourrage = Me._TypeFourrageX.Entity.Code_type_fourrage
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut As System.Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As System.Nullable(Of Byte))
            ' Unlike the keys, assigned without comparison or event.
            Me._Statut = value
        End Set
    End Property
#End Region

#Region "VARIABLES PRIVEES"
    Private _Code_produit As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Code_type_fourrage As Integer
    Private _TypeFourrageX As Data.Linq.EntityRef(Of TypeFourrage)
    Private _Statut As System.Nullable(Of Byte)
#End Region

End Class
