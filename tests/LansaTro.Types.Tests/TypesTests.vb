Imports Xunit

Namespace Tests
    Public Class TypesTests

        <Fact>
        Public Sub CodeEntiteSuitLeNiveau()
            Assert.Equal(33, New Id(5, 7, 12, 33, EnumsApplication.Location.NATIONAL).CodeEntite)
            Assert.Equal(12, New Id(5, 7, 12, 33, EnumsApplication.Location.REGIONAL).CodeEntite)
            Assert.Equal(0, New Id(5, 7, 12, 33, EnumsApplication.Location.ELEVEUR).CodeEntite)
        End Sub

        <Fact>
        Public Sub IdEgalSurTousLesCodes()
            Dim id As New Id(5, 7, 12, 33, EnumsApplication.Location.ELEVEUR)
            Dim copie As Id = CType(id.Clone(), Id)
            Assert.True(id.EstEgal(copie))
            copie.SetCodeElement(6)
            Assert.False(id.EstEgal(copie))
            Assert.False(id.EstEgal(New Id(5, 7, 12, 33, EnumsApplication.Location.REGIONAL)))
            Assert.False(id.EstEgal(Nothing))
        End Sub

        <Fact>
        Public Sub NomDeProprieteDuAccesseur()
            Dim setter = GetType(Id).GetProperty("CodeElement").GetGetMethod()
            Assert.Equal("CodeElement", MyBaseViewModel.NomPropriete(setter))
            Assert.Equal("EstEgal", MyBaseViewModel.NomPropriete(GetType(Id).GetMethod("EstEgal")))
        End Sub
    End Class
End Namespace
