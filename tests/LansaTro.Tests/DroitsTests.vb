Imports Xunit
Imports LansaTro.EnumsApplication
Imports LansaTro.Produits.DroitsDAccess

Namespace Tests
    ''' <summary>The product rights, wrapped role by role as DroitsDAccessBuilder does.</summary>
    Public Class DroitsTests

        <Fact>
        Public Sub ChaqueRoleElargitLesDroits()
            ' A plain user writes only at the ELEVEUR level and may not even read MONDIAL.
            Dim utilisateur As IDroitsAccess = New DroitsUtilisateur
            Assert.True(utilisateur.PeutEcrire(Location.ELEVEUR))
            Assert.False(utilisateur.PeutEcrire(Location.REGIONAL))
            Assert.False(utilisateur.PeutLire(Location.MONDIAL))

            ' Each role wraps the rights it widens: the regional manager adds writing at REGIONAL
            ' but not at NATIONAL.
            Dim regional As IDroitsAccess = New DroitsResponsableRegional(utilisateur)
            Assert.True(regional.PeutEcrire(Location.REGIONAL))
            Assert.False(regional.PeutEcrire(Location.NATIONAL))

            ' The administrator adds MONDIAL and keeps REGIONAL from the wrapped regional manager,
            ' yet NATIONAL stays refused because no role in the chain grants it.
            Dim administrateur As IDroitsAccess = New DroitsAdministrateur(regional)
            Assert.True(administrateur.PeutEcrire(Location.MONDIAL))
            Assert.True(administrateur.PeutEcrire(Location.REGIONAL))
            Assert.False(administrateur.PeutEcrire(Location.NATIONAL))

            ' A national manager wrapping a plain user may read MONDIAL, which the user alone may
            ' not.
            Assert.True(New DroitsResponsableNational(utilisateur).PeutLire(Location.MONDIAL))
        End Sub

        <Fact>
        Public Sub SansDroitsEnveloppesToutEstRefuse()
            ' With Nothing wrapped, even the role's own level is refused.
            Assert.False(New DroitsResponsableRegional(Nothing).PeutEcrire(Location.REGIONAL))
        End Sub
    End Class
End Namespace
