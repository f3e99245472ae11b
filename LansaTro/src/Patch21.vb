' Removes rows in the production, rearing-system and calculation tables whose user, region and
' breeder codes match no breeder, and sets non-positive indicator and nutrient values to zero. All
' breeders are loaded into memory once, then each table's distinct code triples are checked
' against that list. Production rows go through ProductionEleveurRepository, rearing-system rows
' are queued and committed together, and calculations are removed one by one through
' CalculViewModel. It returns True at the end, or logs any exception and returns False, keeping
' whatever was committed before the failure.
Imports System.Reflection

Public Class Patch21
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 21
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Correction des tables PRODUCTION_ELEVEUR et SYSTEME_ELEVAGE_ELEVEUR"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' This in-memory list serves as the lookup for all three passes, so breeders are read
            ' from the database only once.
            Dim listeEleveur As List(Of Eleveur) = (From source In db.Eleveur Select source).ToList()
            Dim listeProdection = (From source In db.ProductionEleveur Select source.Code_user, source.Code_region_user, source.Code_eleveur).Distinct().ToList()

            For Each tp In listeProdection
                Dim codeUser As Integer = tp.Code_user
                Dim codeEleveur As Integer = tp.Code_eleveur
                Dim codeRegionUser As Integer = tp.Code_region_user
                ' SingleOrDefault throws if two breeders share the same triple, which ends the
                ' patch in the Catch with False.
                Dim eleveurATrouver As Eleveur = (From source In listeEleveur Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser Select source).SingleOrDefault
                If (IsNothing(eleveurATrouver)) Then
                    ProductionEleveurRepository.SupprimerProductionEleveur(codeEleveur, codeUser, codeRegionUser)
                End If
            Next

            Dim listeSysteme = (From source In db.SystemeElevageEleveur Select source.Code_user, source.Code_region_user, source.Code_eleveur).Distinct().ToList()

            For Each tp In listeSysteme
                Dim codeUser As Integer = tp.Code_user
                Dim codeEleveur As Integer = tp.Code_eleveur
                Dim codeRegionUser As Integer = tp.Code_region_user
                Dim eleveurATrouver As Eleveur = (From source In listeEleveur Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser Select source).SingleOrDefault
                If (IsNothing(eleveurATrouver)) Then
                    ' These deletions are only queued; they reach the database at the
                    ' SubmitChanges that follows the loop.
                    db.SystemeElevageEleveur.DeleteAllOnSubmit((From source In db.SystemeElevageEleveur Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser))
                End If
            Next
            db.SubmitChanges()

            Dim requete As String
            ' "not Valeur > 0" matches zero and negative values, so -3 becomes '0', while NULL
            ' values are left unchanged because the comparison is unknown.
            requete = "update INDICATEUR_CALCUL set Valeur = '0' WHERE not Valeur > 0"
            myBaseConnector.LanceRequete(requete)
            requete = "update NUTRIMENT_CALCUL set Valeur = '0' WHERE not Valeur > 0"
            myBaseConnector.LanceRequete(requete)

            Dim listeCalcul = (From source In db.Calcul Select source.Code_user, source.Code_region_user, source.Code_eleveur).Distinct().ToList()

            For Each tp In listeCalcul
                Dim codeUser As Integer = tp.Code_user
                Dim codeEleveur As Integer = tp.Code_eleveur
                Dim codeRegionUser As Integer = tp.Code_region_user
                Dim eleveurATrouver As Eleveur = (From source In listeEleveur Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser Select source).SingleOrDefault
                If (IsNothing(eleveurATrouver)) Then
                    ' The calculations are listed with ToList before the loop, so the query has
                    ' finished before SupprimerCalcul deletes any of them.
                    Dim listeCalculSupprimer As List(Of Calcul) = (From source In db.Calcul Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser).ToList()

                    For Each calculSuppr In listeCalculSupprimer
                        Dim codeCalculSuppr As Integer = calculSuppr.Code_calcul

                        CalculViewModel.SupprimerCalcul(codeCalculSuppr, codeUser, codeRegionUser)
                    Next
                End If
            Next

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())

            Return False
        End Try
    End Function
End Class
