' LINQ to SQL entity for the PRODUIT_MONDIAL_TYPE_FOURRAGE table, linking a global product to a
' forage type through a key made of both codes. The base class sets the product code through
' SetCodeProduit, and the TypeFourrageX association loads the forage type by Code_type_fourrage.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="PRODUIT_MONDIAL_TYPE_FOURRAGE")> _
Public Class ProduitMondialTypeFourrage
    Inherits ProduitCommunTypeFourrage

    Private _Code_produit_mondial As Integer
    Private _Code_type_fourrage As Integer
    Private _TypeFourrageX As EntityRef(Of TypeFourrage)
    Private _Statut As Byte?

    ''' <summary>
    ''' Assigns through the property, so a change raises OnPropertyChanged.
    ''' </summary>
    Public Overrides Sub SetCodeProduit(codeProduit As Integer)
        Code_produit_mondial = codeProduit
    End Sub

    Public Overrides Sub SetCodeEntite()
    End Sub

    <Column(Storage:="_Code_produit_mondial", IsPrimaryKey:=True)> _
    Public Property Code_produit_mondial As Integer
        Get
            Return _Code_produit_mondial
        End Get
        Set(ByVal value As Integer)
            ' Equal values are ignored, so the notification is raised only on a real change.
            If Not IsEquals(_Code_produit_mondial, value) Then
                _Code_produit_mondial = value
                OnPropertyChanged("Code_produit_mondial")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_type_fourrage", IsPrimaryKey:=True)> _
    Public Overrides Property Code_type_fourrage As Integer
        Get
            Return _Code_type_fourrage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_fourrage, value) Then
                _Code_type_fourrage = value
                OnPropertyChanged("Code_type_fourrage")
            End If
        End Set
    End Property

    <Association(Storage:="_TypeFourrageX", ThisKey:="Code_type_fourrage")> _
    Public Property TypeFourrageX As TypeFourrage
        Get
            Return Me._TypeFourrageX.Entity
        End Get
        Set(ByVal value As TypeFourrage)
            ' Assigning a forage type copies its code straight into the field, bypassing the
            ' property, so no change notification is raised for Code_type_fourrage; assigning
            ' Nothing leaves the code as it was.
            Me._TypeFourrageX.Entity = value
            If Not IsNothing(value) Then
                _Code_type_fourrage = Me._TypeFourrageX.Entity.Code_type_fourrage
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property
End Class
