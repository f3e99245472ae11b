''' <summary>
''' Maps the ACTION_CALCULAPPLICATIONADELOR table.
''' </summary>
<Table(Name:="ACTION_CALCULAPPLICATIONADELOR")>
Public Class ActionCalculapplicationadelor
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_action_calcul As Integer

    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)>
    Public Property Code_action_calcul() As Integer
        Get
            Return _Code_action_calcul
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_action_calcul, value) Then
                _Code_action_calcul = value
                OnPropertyChanged("Code_action_calcul")
            End If
        End Set
    End Property

    Private _Code_application_jalvelio As Integer

    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

End Class
