Imports System.Reflection

''' <summary>
''' Base of the view models: notifies the screens bound to them. A property setter may pass its
''' own method (set_Nom gives Nom); no name at all refreshes every property.
''' </summary>
Public MustInherit Class MyBaseViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub OnPropertyChanged(ByVal methode As MethodBase)
        OnPropertyChanged(NomPropriete(methode))
    End Sub

    ''' <summary>The property an accessor belongs to: set_Nom and get_Nom give Nom.</summary>
    Friend Shared Function NomPropriete(ByVal methode As MethodBase) As String
        Dim nom As String = methode.Name
        If nom.StartsWith("set_") OrElse nom.StartsWith("get_") Then nom = nom.Substring(4)
        Return nom
    End Function
End Class
