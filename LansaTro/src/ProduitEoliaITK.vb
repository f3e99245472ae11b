''' <summary>
''' Maps the PRODUIT_EOLIA_ITK table.
''' </summary>
<Table(Name:="PRODUIT_EOLIA_ITK")>
Public Class ProduitEoliaITK
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' First of six key columns: Code_ITK, Code_etape_itk, Code_produit_eolia, Code_region_user,
    ''' Code_user and No_bloc. Only Commentaire, Periode, Quantite and Statut are plain values, so
    ''' editing any key column makes the object stand for a different row.
    ''' </summary>
    Private _Code_ITK As Integer

    <Column(Storage:="_Code_ITK", IsPrimaryKey:=True)>
    Public Property Code_ITK() As Integer
        Get
            Return _Code_ITK
        End Get
        Set(ByVal value As Integer)
            ' PropertyChanged fires only when the value differs from the stored one; every
            ' notifying setter of this class follows this pattern.
            If Not IsEquals(_Code_ITK, value) Then
                _Code_ITK = value
                OnPropertyChanged("Code_ITK")
            End If
        End Set
    End Property

    Private _Code_etape_itk As Integer

    <Column(Storage:="_Code_etape_itk", IsPrimaryKey:=True)>
    Public Property Code_etape_itk() As Integer
        Get
            Return _Code_etape_itk
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_etape_itk, value) Then
                _Code_etape_itk = value
                OnPropertyChanged("Code_etape_itk")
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

    ''' <summary>
    ''' Code_region_user and Code_user both belong to the key, so each user and user region holds
    ''' separate rows for the same ITK, step, product and No_bloc.
    ''' </summary>
    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Commentaire As String

    <Column(Storage:="_Commentaire")>
    Public Property Commentaire() As String
        Get
            Return _Commentaire
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Commentaire, value) Then
                _Commentaire = value
                OnPropertyChanged("Commentaire")
            End If
        End Set
    End Property

    ''' <summary>
    ''' No_bloc is a key column too, so two rows can share every other key value and differ only
    ''' here.
    ''' </summary>
    Private _No_bloc As Integer

    <Column(Storage:="_No_bloc", IsPrimaryKey:=True)>
    Public Property No_bloc() As Integer
        Get
            Return _No_bloc
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_bloc, value) Then
                _No_bloc = value
                OnPropertyChanged("No_bloc")
            End If
        End Set
    End Property

    Private _Periode As String

    <Column(Storage:="_Periode")>
    Public Property Periode() As String
        Get
            Return _Periode
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Periode, value) Then
                _Periode = value
                OnPropertyChanged("Periode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Quantite and Periode are stored as text, not numbers, and nothing in this class checks their
    ''' format.
    ''' </summary>
    Private _Quantite As String

    <Column(Storage:="_Quantite")>
    Public Property Quantite() As String
        Get
            Return _Quantite
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Quantite, value) Then
                _Quantite = value
                OnPropertyChanged("Quantite")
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
            ' Statut alone is set with no equality check and no PropertyChanged.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the parent ProduitEolia row, found through Code_produit_eolia.
    ''' </summary>
    Private _ProduitX As EntityRef(Of ProduitEolia)

    <Association(Storage:="_ProduitX", ThisKey:="Code_produit_eolia")>
    Public Property ProduitX() As ProduitEolia
        Get
            Return _ProduitX.Entity
        End Get
        Set(ByVal value As ProduitEolia)
            _ProduitX.Entity = value
            ' Assigning a product writes its key straight into the backing field, bypassing the
            ' setter and its notification; assigning Nothing clears the link and keeps the former
            ' code.
            If Not IsNothing(value) Then _Code_produit_eolia = value.Code_produit_eolia
        End Set
    End Property

End Class
