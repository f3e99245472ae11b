Imports Xunit

Namespace Tests
    Public Class ProgressBarViewTests

        <Fact>
        Public Sub AvancementDansLaBarre()
            Dim vue As New ProgressBarView
            vue.SetMax(10)
            vue.SetPbValue(3)
            vue.UpdateEnteteAuto()
            Assert.Equal("3 / 10", vue.Entete)
            Assert.True(vue.Valide(10))
            Assert.False(vue.Valide(11))
            vue.Nettoyage()
            Assert.False(vue.Valide(1))
        End Sub
    End Class
End Namespace
