''' <summary>
''' Base of the steps of the calculation wizard. Each step says which it is (CodeEtape), starts
''' from the data of the step before it and then sets its own (InitEtape).
''' </summary>
Public MustInherit Class EtapeEnCoursViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride ReadOnly Property CodeEtape() As CodesEtapesCalcul

    ''' <summary>
    ''' Data of the calculation at this step.
    ''' </summary>
    Public Property Donnees As DonneesCalcul

    ''' <summary>
    ''' Sets the step's own values; a step with none keeps this empty one.
    ''' </summary>
    Public Overridable Sub InitEtape()
    End Sub

    ''' <summary>
    ''' The first step (no previous one) starts without data.
    ''' </summary>
    Protected Sub ConstructEtape(ByVal etapePrecedent As EtapeEnCoursViewModel)
        If Not IsNothing(etapePrecedent) Then Donnees = etapePrecedent.Donnees
        InitEtape()
    End Sub

End Class
