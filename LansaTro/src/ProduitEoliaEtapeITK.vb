''' <summary>
''' Maps the PRODUIT_EOLIA_ETAPE_ITK table.
''' </summary>
<Table(Name:="PRODUIT_EOLIA_ETAPE_ITK")>
Public Class ProduitEoliaEtapeITK
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' First of four key columns (Code_etape_itk, Code_pays, Code_produit_eolia, Code_region); a
    ''' row is identified by all four together, so the same step code can appear again for another
    ''' country, region or product.
    ''' </summary>
    Private _Code_etape_itk As Integer

    <Column(Storage:="_Code_etape_itk", IsPrimaryKey:=True)>
    Public Property Code_etape_itk() As Integer
        Get
            Return _Code_etape_itk
        End Get
        Set(ByVal value As Integer)
            ' The equality test means PropertyChanged fires only on an actual change; the other
            ' notifying setters of this class work the same way.
            If Not IsEquals(_Code_etape_itk, value) Then
                _Code_etape_itk = value
                OnPropertyChanged("Code_etape_itk")
            End If
        End Set
    End Property

    Private _Code_pays As Integer

    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    Private _Code_produit_eolia As Integer

    <Column(Storage:="_Code_produit_eolia", IsPrimaryKey:=True)>
    Public Property Code_produit_eolia() As Integer
        Get
            Return _Code_produit_eolia
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_produit_eolia, value) Then
                _Code_produit_eolia = value
                OnPropertyChanged("Code_produit_eolia")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _Par_defaut As Boolean

    ''' <summary>
    ''' Par_defaut is a plain column outside the key, so changing it never changes which row this
    ''' is.
    ''' </summary>
    <Column(Storage:="_Par_defaut")>
    Public Property Par_defaut() As Boolean
        Get
            Return _Par_defaut
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Par_defaut, value) Then
                _Par_defaut = value
                OnPropertyChanged("Par_defaut")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Statut is stored with no equality check and raises no PropertyChanged, unlike the
            ' other columns.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the parent ProduitEolia row, reached through Code_produit_eolia as the association's
    ''' key.
    ''' </summary>
    Private _ProduitX As EntityRef(Of ProduitEolia)

    <Association(Storage:="_ProduitX", ThisKey:="Code_produit_eolia")>
    Public Property ProduitX() As ProduitEolia
        Get
            Return _ProduitX.Entity
        End Get
        Set(ByVal value As ProduitEolia)
            _ProduitX.Entity = value
            ' Setting the product copies its key straight into the backing field, so no
            ' PropertyChanged is raised for Code_produit_eolia; setting Nothing drops the linked
            ' object but leaves the former code in place.
            If Not IsNothing(value) Then _Code_produit_eolia = value.Code_produit_eolia
        End Set
    End Property

End Class
