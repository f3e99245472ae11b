' Overrides where the shared product repository base gets its data, so that it opens a test
' database file in the executable's directory.
Namespace Produits.Repository
    Public Class ProduitMockRepository
        Inherits ProduitAbstraitRepository

#Region "methode d'acces à la base"

        Friend Overrides Function RenvoieSource() As Database.ProduitDbContext
            ' The Icownic flag chooses which test file is opened; when the flag is off, the
            ' Sandifeed file is used.
            If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return New Database.ProduitDbContext(Declarations.REP_EXECUTABLE & "\Icownic_Base_de_test.sdf")
            Else
                Return New Database.ProduitDbContext(Declarations.REP_EXECUTABLE & "\Sandifeed_Base_de_test.sdf")
            End If

        End Function

#End Region

    End Class
End Namespace
