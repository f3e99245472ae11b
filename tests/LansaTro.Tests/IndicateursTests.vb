Imports Xunit

Namespace Tests
    ''' <summary>The milk a ration permits, as Ration.Indicateurs hands it to the economic indicators.</summary>
    Public Class IndicateursTests

        <Fact>
        Public Sub LaProductionPermiseEstLaPlusLimitante()
            Dim dto As New dtoIndicateursEconomiques()
            dto.SetLaitUFL(28, 30, 25)
            Assert.Equal(25.0F, dto.ProductionPermise)
        End Sub
    End Class
End Namespace
