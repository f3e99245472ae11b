''' <summary>
''' Maps the TYPE_PRIX_PRODUIT_REGIONAL table.
''' </summary>
<Table(Name:="TYPE_PRIX_PRODUIT_REGIONAL")>
Public Class TypePrixProduitRegional
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised through OnPropertyChanged by both setters, and only when IsEquals reports a new
    ''' value.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_produit_regional As Integer

    ''' <summary>
    ''' Code_produit_regional and Code_region together form the composite key, so the same regional
    ''' product code can occur once per region.
    ''' </summary>
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)>
    Public Property Code_produit_regional() As Integer
        Get
            Return _Code_produit_regional
        End Get
        Set(ByVal value As Integer)
            ' LINQ to SQL writes the field through Storage when loading, so only assignments made
            ' from code pass this check and notify.
            If Not IsEquals(_Code_produit_regional, value) Then
                _Code_produit_regional = value
                OnPropertyChanged("Code_produit_regional")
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

End Class
