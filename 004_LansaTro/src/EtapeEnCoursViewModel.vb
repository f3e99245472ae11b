''' <summary>
''' A step of the calculation wizard, known by its code. Each step is built from the step before
''' it, which it keeps so the wizard can go back.
''' </summary>
Public MustInherit Class EtapeEnCoursViewModel
    Inherits MyBaseViewModel

    Public MustOverride ReadOnly Property CodeEtape() As CodesEtapesCalcul

    Private _etapePrecedent As EtapeEnCoursViewModel
    Public ReadOnly Property EtapePrecedent() As EtapeEnCoursViewModel
        Get
            Return _etapePrecedent
        End Get
    End Property

    ''' <summary>Prepares what the step shows; nothing unless the step needs it.</summary>
    Public Overridable Sub InitEtape()
    End Sub

    Protected Sub ConstructEtape(ByVal etapePrecedent As EtapeEnCoursViewModel)
        _etapePrecedent = etapePrecedent
        InitEtape()
    End Sub
End Class
