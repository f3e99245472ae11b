''' <summary>
''' Maps the GROUPE_PRODUIT table.
''' </summary>
<Table(Name:="GROUPE_PRODUIT")>
Public Class GroupeProduit
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The setters raise this only when IsEquals reports a change, so assigning the current value
    ''' notifies no binding.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_groupe_produit As Integer

    ''' <summary>
    ''' Storage makes the mapping read and write _Code_groupe_produit directly, bypassing the
    ''' setter, so loading rows raises no PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Code_groupe_produit", IsPrimaryKey:=True)>
    Public Property Code_groupe_produit() As Integer
        Get
            Return _Code_groupe_produit
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_groupe_produit, value) Then
                _Code_groupe_produit = value
                ' The name passed must match the property name exactly, or bindings to it will not
                ' refresh.
                OnPropertyChanged("Code_groupe_produit")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

End Class
