''' <summary>
''' Maps the GAMME table.
''' </summary>
<Table(Name:="GAMME")>
Public Class Gamme
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter raises this only after storing the new value. The string passed must match the
    ''' property name exactly, or bound controls will not refresh.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_gamme As Integer

    <Column(Storage:="_Code_gamme", IsPrimaryKey:=True)>
    Public Property Code_gamme() As Integer
        Get
            Return _Code_gamme
        End Get
        Set(ByVal value As Integer)
            ' The field is written and listeners notified only when IsEquals reports a different
            ' value, so assigning the current code again raises nothing.
            If Not IsEquals(_Code_gamme, value) Then
                _Code_gamme = value
                OnPropertyChanged("Code_gamme")
            End If
        End Set
    End Property

End Class
