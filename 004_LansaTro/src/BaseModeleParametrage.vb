Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Base of the parametrage models and their view models: notifies the screens bound to them, as
''' MyBaseViewModel does.
''' </summary>
Public MustInherit Class BaseModeleParametrage
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub OnPropertyChanged(ByVal methode As MethodBase)
        OnPropertyChanged(MyBaseViewModel.NomPropriete(methode))
    End Sub
End Class
