' Maps one row of PRODUIT_NATIONAL_TYPE_FOURRAGE for LINQ to SQL, linking a national product, a
' country and a forage type through a three-column composite primary key. SetCodeProduit and
' SetCodeEntite supply the product and country parts. The forage type part is set through
' Code_type_fourrage or by assigning TypeFourrageX. Scalar key setters notify only when the value
' differs, and the association setters bypass notification by writing the backing field.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="PRODUIT_NATIONAL_TYPE_FOURRAGE")> _
Public Class ProduitNationalTypeFourrage
    Inherits ProduitCommunTypeFourrage

#Region "Champs mapping"

    Private _Code_produit_national As Integer

    Private _Code_pays As Integer
    ''' <summary>
    ''' Holds the associated Pays. Its code is copied into _Code_pays only when a non-null entity is
    ''' assigned.
    ''' </summary>
    Private _PaysX As EntityRef(Of Pays)

    Private _Code_type_fourrage As Integer
    ''' <summary>
    ''' Holds the associated TypeFourrage. _Code_type_fourrage follows it on non-null assignment.
    ''' </summary>
    Private _TypeFourrageX As EntityRef(Of TypeFourrage)

    Private _Statut As Nullable(Of Byte)


#End Region



#Region "Requete linq"

    ''' <summary>
    ''' Goes through Code_produit_national, so listeners see the change.
    ''' </summary>
    Public Overrides Sub SetCodeProduit(ByVal codeProduit As Integer)
        Code_produit_national = codeProduit
    End Sub


    ''' <summary>
    ''' Every call resets the country key part to CODE_PAYS_BASE, whatever country was set before.
    ''' </summary>
    Public Overrides Sub SetCodeEntite()
        Code_pays = CODE_PAYS_BASE
    End Sub

#End Region

#Region "Champs non mappe"

#End Region

#Region "Propriétés automatiques et composée"


    <Column(Storage:="_Code_produit_national", IsPrimaryKey:=True)> _
    Public Property Code_produit_national() As Integer
        Get
            Return Me._Code_produit_national
        End Get
        Set(ByVal value As Integer)
            ' Equal values are skipped, so no redundant PropertyChanged fires.
            If Not IsEquals(Me._Code_produit_national, value) Then
                Me._Code_produit_national = value
                OnPropertyChanged("Code_produit_national")
            End If

        End Set
    End Property

    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)> _
    Public Property Code_pays() As Integer
        Get
            Return Me._Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_pays, value) Then
                Me._Code_pays = value
                OnPropertyChanged("Code_pays")
            End If

        End Set
    End Property
    <Association(Storage:="_PaysX", ThisKey:="Code_pays")> _
    Public Property PaysX() As Pays
        Get
            Return Me._PaysX.Entity
        End Get
        Set(ByVal value As Pays)
            ' With Nothing, only the reference is cleared and _Code_pays keeps its old value.
            ' Otherwise the field is written directly, without notification.
            Me._PaysX.Entity = value
            If Not IsNothing(value) Then
                Me._Code_pays = Me._PaysX.Entity.Code_pays
            End If
        End Set
    End Property


    <Column(Storage:="_Code_type_fourrage", IsPrimaryKey:=True)> _
    Public Overrides Property Code_type_fourrage() As Integer
        Get
            Return Me._Code_type_fourrage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_type_fourrage, value) Then
                Me._Code_type_fourrage = value
                OnPropertyChanged("Code_type_fourrage")
            End If

        End Set
    End Property
    <Association(Storage:="_TypeFourrageX", ThisKey:="Code_type_fourrage")> _
    Public Property TypeFourrageX() As TypeFourrage
        Get
            Return Me._TypeFourrageX.Entity
        End Get
        Set(ByVal value As TypeFourrage)
            ' If a forage type with code 5 is assigned, _Code_type_fourrage becomes 5 silently.
            ' Assigning Nothing leaves the previous code in place.
            Me._TypeFourrageX.Entity = value
            If Not IsNothing(value) Then
                Me._Code_type_fourrage = Me._TypeFourrageX.Entity.Code_type_fourrage
            End If
        End Set
    End Property


    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' The status is stored as given, with no equality check and no PropertyChanged.
            Me._Statut = value
        End Set
    End Property

#End Region


End Class
