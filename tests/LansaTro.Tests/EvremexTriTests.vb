Imports LansaTro.Evremex.Model
Imports Xunit

Namespace Tests
    ''' <summary>The order of the Evremex formulas and directions for use, as their lists sort them.</summary>
    Public Class EvremexTriTests

        <Fact>
        Public Sub UneCleInferieureEtUneSuperieureNeDonnentPasUnEgal()
            Assert.True(New Formule(1, 5, "a", False).CompareTo(New Formule(2, 3, "b", False)) < 0)
            Assert.True(New ModeEmploi(1, 2, 1, Nothing).CompareTo(New ModeEmploi(2, 1, 1, Nothing)) < 0)
        End Sub
    End Class
End Namespace
