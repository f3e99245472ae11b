''' <summary>
''' Maps the TYPE_PRIX_PRODUIT table.
''' </summary>
<Table(Name:="TYPE_PRIX_PRODUIT")>
Public Class TypePrixProduit
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged for each key column and for Montant, and only when the value
    ''' actually changes; the Statut setter never raises it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter passes its own property name as a string literal, so renaming a property means
    ''' changing that string too, or bound views stop refreshing.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_produit As Integer

    ''' <summary>
    ''' The five IsPrimaryKey columns (Code_produit, Code_region_user, Code_type_prix, Code_user,
    ''' Date_prix) form one composite key, so a price row is identified only by all five together.
    ''' </summary>
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)>
    Public Property Code_produit() As Integer
        Get
            Return _Code_produit
        End Get
        Set(ByVal value As Integer)
            ' The field is written, and PropertyChanged raised, only when IsEquals reports a
            ' different value; LINQ to SQL fills _Code_produit through Storage when loading rows,
            ' so loading bypasses this setter and raises nothing.
            If Not IsEquals(_Code_produit, value) Then
                _Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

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

    Private _Code_type_prix As Integer

    <Column(Storage:="_Code_type_prix", IsPrimaryKey:=True)>
    Public Property Code_type_prix() As Integer
        Get
            Return _Code_type_prix
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_prix, value) Then
                _Code_type_prix = value
                OnPropertyChanged("Code_type_prix")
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

    Private _Date_prix As Date

    ''' <summary>
    ''' Date_prix is the only key column that is not an integer code; a .NET Date value carries a
    ''' time of day as well as the day.
    ''' </summary>
    <Column(Storage:="_Date_prix", IsPrimaryKey:=True)>
    Public Property Date_prix() As Date
        Get
            Return _Date_prix
        End Get
        Set(ByVal value As Date)
            If Not IsEquals(_Date_prix, value) Then
                _Date_prix = value
                OnPropertyChanged("Date_prix")
            End If
        End Set
    End Property

    Private _Montant As Nullable(Of Single)

    ''' <summary>
    ''' Montant is nullable: Nothing stands for a NULL column, which is distinct from an amount of
    ''' 0.
    ''' </summary>
    <Column(Storage:="_Montant", CanBeNull:=True)>
    Public Property Montant() As Nullable(Of Single)
        Get
            Return _Montant
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Montant, value) Then
                _Montant = value
                OnPropertyChanged("Montant")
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
            ' Statut is stored as given, with no IsEquals check and no PropertyChanged, so a view
            ' bound to it is not told when it changes.
            _Statut = value
        End Set
    End Property

End Class
