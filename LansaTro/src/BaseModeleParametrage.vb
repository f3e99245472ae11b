Imports System.Reflection

''' <summary>
''' Base of the parametrage models and their view models: notifies the screens bound to them, as
''' MyBaseViewModel does,
''' and copies itself.
''' </summary>
Public MustInherit Class BaseModeleParametrage
    Implements INotifyPropertyChanged
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub OnPropertyChanged(ByVal methode As MethodBase)
        OnPropertyChanged(MyBaseViewModel.NomPropriete(methode))
    End Sub

    ''' <summary>A shallow copy; the elements that hold lists or a state copy those too.</summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
