''' <summary>
''' Maps the PRODUIT_MONDIAL_OBJECTIF_MINERAL table.
''' </summary>
<Table(Name:="PRODUIT_MONDIAL_OBJECTIF_MINERAL")>
Public Class ProduitMondialObjectifMineral
    Inherits ProduitCommunObjectifMineral

    ''' <summary>
    ''' Fills the worldwide half of the two-part primary key. The other half is
    ''' Code_objectif_mineral, so each row pairs one worldwide product with one mineral objective.
    ''' </summary>
    Public Overrides Sub SetCodeProduit(ByVal codeProduit As Integer)
        Code_produit_mondial = codeProduit
    End Sub

    ''' <summary>
    ''' Worldwide rows belong to no country or region, so there is no entity key to set.
    ''' </summary>
    Public Overrides Sub SetCodeEntite()
    End Sub

    Private _Code_objectif_mineral As Integer

    <Column(Storage:="_Code_objectif_mineral", IsPrimaryKey:=True)>
    Public Overrides Property Code_objectif_mineral() As Integer
        Get
            Return _Code_objectif_mineral
        End Get
        Set(ByVal value As Integer)
            ' Because of the equality check, OnPropertyChanged fires only on a real change.
            ' Assigning the current code again raises nothing.
            If Not IsEquals(_Code_objectif_mineral, value) Then
                _Code_objectif_mineral = value
                OnPropertyChanged("Code_objectif_mineral")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This key column pairs with Code_objectif_mineral and is filled by SetCodeProduit.
    ''' </summary>
    Private _Code_produit_mondial As Integer

    <Column(Storage:="_Code_produit_mondial", IsPrimaryKey:=True)>
    Public Property Code_produit_mondial() As Integer
        Get
            Return _Code_produit_mondial
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_produit_mondial, value) Then
                _Code_produit_mondial = value
                OnPropertyChanged("Code_produit_mondial")
            End If
        End Set
    End Property

    Private _ObjectifMineralX As EntityRef(Of ObjectifMineral)

    <Association(Storage:="_ObjectifMineralX", ThisKey:="Code_objectif_mineral")>
    Public Property ObjectifMineralX() As ObjectifMineral
        Get
            Return _ObjectifMineralX.Entity
        End Get
        Set(ByVal value As ObjectifMineral)
            ' Assigning Nothing clears the reference but keeps the old key. A non-null objective
            ' has its key copied straight into the backing field, so no change notification is
            ' raised for Code_objectif_mineral.
            _ObjectifMineralX.Entity = value
            If Not IsNothing(value) Then _Code_objectif_mineral = value.Code_objectif_mineral
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the key setters, Statut is stored with no equality check and raises no change
            ' notification.
            _Statut = value
        End Set
    End Property

End Class
