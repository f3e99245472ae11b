' Maps one row of PRODUIT_OBJECTIF_MINERAL for LINQ to SQL, keyed by four columns: product, user,
' the user's region and mineral objective. SetCodeProduit fills the product part. SetCodeEntite
' fills both the user and region parts from base constants, so that pair is set together. The
' objective part comes from Code_objectif_mineral or from assigning ObjectifMineralX. Unlike the
' national variants, there is no association for the user, only plain key columns.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="PRODUIT_OBJECTIF_MINERAL")> _
Public Class ProduitObjectifMineral
    Inherits ProduitCommunObjectifMineral

#Region "Champs mapping"

    Private _Code_produit As Integer

    ''' <summary>
    ''' Together with _Code_region_user, this forms the user part of the primary key. Neither has an
    ''' entity reference here.
    ''' </summary>
    Private _Code_user As Integer
    Private _Code_region_user As Integer

    Private _Code_objectif_mineral As Integer
    Private _ObjectifMineralX As EntityRef(Of ObjectifMineral)

    ''' <summary>
    ''' Nullable, so a row can exist without any status.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)


#End Region

#Region "Requete linq"

    Public Overrides Sub SetCodeProduit(ByVal codeProduit As Integer)
        ' Routes through the property, so a real change raises PropertyChanged for Code_produit.
        Code_produit = codeProduit
    End Sub

    Public Overrides Sub SetCodeEntite()
        ' Sets both user key parts, to CODE_TECHNICIEN_BASE and CODE_REGION_BASE. Whatever user
        ' and region the row held before are overwritten.
        Code_user = CODE_TECHNICIEN_BASE
        Code_region_user = CODE_REGION_BASE
    End Sub

#End Region

#Region "Champs non mappe"

#End Region

#Region "Propriétés automatiques et composée"


    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As Integer
        Get
            Return Me._Code_produit
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_produit, value) Then
                Me._Code_produit = value
                OnPropertyChanged("Code_produit")
            End If

        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            ' Notification is raised only when the value changes, and the same applies to every
            ' key column in this class.
            If Not IsEquals(Me._Code_user, value) Then
                Me._Code_user = value
                OnPropertyChanged("Code_user")
            End If

        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            ' The region is a separate key column, so the same user code under two regions
            ' identifies two distinct rows.
            If Not IsEquals(Me._Code_region_user, value) Then
                Me._Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If

        End Set
    End Property


    <Column(Storage:="_Code_objectif_mineral", IsPrimaryKey:=True)> _
    Public Overrides Property Code_objectif_mineral() As Integer
        Get
            Return Me._Code_objectif_mineral
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_objectif_mineral, value) Then
                Me._Code_objectif_mineral = value
                OnPropertyChanged("Code_objectif_mineral")
            End If

        End Set
    End Property
    <Association(Storage:="_ObjectifMineralX", ThisKey:="Code_objectif_mineral")> _
    Public Property ObjectifMineralX() As ObjectifMineral
        Get
            Return Me._ObjectifMineralX.Entity
        End Get
        Set(ByVal value As ObjectifMineral)
            ' Assigning Nothing empties the reference but keeps _Code_objectif_mineral as it was.
            ' A non-null objective overwrites the field directly, with no PropertyChanged.
            Me._ObjectifMineralX.Entity = value
            If Not IsNothing(value) Then
                Me._Code_objectif_mineral = Me._ObjectifMineralX.Entity.Code_objectif_mineral
            End If
        End Set
    End Property


    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' The status is written directly, without comparison or change notification.
            Me._Statut = value
        End Set
    End Property

#End Region


End Class
