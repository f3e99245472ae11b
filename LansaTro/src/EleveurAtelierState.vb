''' <summary>The farmer and the unit (atelier) the farmer sheet is open on, shared by its tabs.</summary>
Public Class EleveurAtelierState
    Public Property EleveurEnCours As Eleveur
    Public Property AtelierEnCours As Atelier

    Public Sub New()
    End Sub

    Public Sub New(ByVal eleveur As Eleveur, ByVal atelier As Atelier)
        EleveurEnCours = eleveur
        AtelierEnCours = atelier
    End Sub
End Class
