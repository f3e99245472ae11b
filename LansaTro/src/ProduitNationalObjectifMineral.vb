' Maps one row of PRODUIT_NATIONAL_OBJECTIF_MINERAL for LINQ to SQL, tying a national product, a
' country and a mineral objective together through a three-column composite primary key. The two
' overrides fill the product and country parts of that key. The objective part comes either from
' Code_objectif_mineral or from assigning ObjectifMineralX. Key setters raise change notification
' only on a real change, while the association setters copy the related entity's code straight
' into the backing field.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="PRODUIT_NATIONAL_OBJECTIF_MINERAL")> _
Public Class ProduitNationalObjectifMineral
    Inherits ProduitCommunObjectifMineral

#Region "Champs mapping"

    Private _Code_produit_national As Integer

    Private _Code_pays As Integer
    ''' <summary>
    ''' Reference to the related Pays row. PaysX keeps _Code_pays in step with it whenever a
    ''' non-null country is assigned.
    ''' </summary>
    Private _PaysX As EntityRef(Of Pays)

    Private _Code_objectif_mineral As Integer
    Private _ObjectifMineralX As EntityRef(Of ObjectifMineral)

    ''' <summary>
    ''' Nullable, so a row may carry no status at all.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)


#End Region



#Region "Requete linq"

    ''' <summary>
    ''' Writes through the property rather than the field, so PropertyChanged is raised when the
    ''' product code actually changes.
    ''' </summary>
    Public Overrides Sub SetCodeProduit(ByVal codeProduit As Integer)
        Code_produit_national = codeProduit
    End Sub


    ''' <summary>
    ''' Always forces the country part of the key to the CODE_PAYS_BASE constant, replacing any
    ''' country set earlier.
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
            ' Comparing first means that reassigning the current value raises no PropertyChanged.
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
            ' Assigning Nothing clears the reference but leaves _Code_pays unchanged. A non-null
            ' country overwrites the field directly, so no notification is raised for Code_pays.
            Me._PaysX.Entity = value
            If Not IsNothing(value) Then
                Me._Code_pays = Me._PaysX.Entity.Code_pays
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
            ' The same rule applies as for PaysX: Nothing keeps the old objective code, and a real
            ' objective sets _Code_objectif_mineral without notification.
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
            ' Unlike the key columns, the status is stored with no comparison and no
            ' PropertyChanged.
            Me._Statut = value
        End Set
    End Property

#End Region


End Class
