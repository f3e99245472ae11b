''' <summary>A criterion (production, breeding or economic): its code and name.</summary>
Public MustInherit Class CritereCommun
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Derived classes call this to raise PropertyChanged, since Visual Basic lets only the
    ''' declaring class raise an event.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride Property Nom() As String
    Public MustOverride ReadOnly Property NomTraduction() As String
    ''' <summary>
    ''' Each derived class supplies its own criterion code.
    ''' </summary>
    Public MustOverride Function GetCode() As Integer
End Class
