' Removes technicians' personal data, with behaviour chosen by the user's role. For an
' administrator, technicians inactive for more than three years are deleted through repository
' calls and, when online, their client folder on the server is erased. For a regional manager,
' rows whose technician no longer exists are deleted with raw SQL. A technician who still manages
' a non-obsolete region is not deleted, and those regions are listed in a message.
' RenvoieListeFichiersClient must fill the folder list before any folder check.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Dynamic
Imports System.Reflection
Imports System.Deployment.Application
Imports System.Windows
Imports System.Windows.Input
Imports LansaTro.Services.Connexion

Public Class NettoyageDonneesPersonelles

    ''' <summary>
    ''' Folder names searched by IsDossierExiste; Nothing until RenvoieListeFichiersClient has run.
    ''' </summary>
    Private _listeFichiersClient As List(Of String)
    Public Sub VerifierDonneesPersonelles()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' The administrator check comes first, so a user with both flags only gets the
        ' verification, and a user with neither gets nothing.
        If ADMINISTRATEUR Then
            VerifierDonneesBase()
        ElseIf EST_RESPONSABLE_REGION Then
            NettoyerDonneesBase()
        End If

    End Sub

    Private Sub VerifierDonneesBase()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Dim aChange As Boolean
            Dim listeInactifs = TechnicienRepository.GetListeElementsInactifs()
            Dim dateLimite As Date
            ' Must run before the loop so that IsDossierExiste has a list to search.
            RenvoieListeFichiersClient()
            dateLimite = DateTime.Now.AddYears(-3)

            For Each tech As Technicien In listeInactifs
                ' A technician qualifies only if the end of activity is strictly earlier than now
                ' minus three years; ending exactly on the cutoff keeps the record.
                If dateLimite > tech.Date_fin_activite Then
                    Dim listeRegions = TechnicienRepository.RenvoieListeRegionsResponsable(tech.Code_technicien)
                    ' IsTechnicienSupprimable also hands obsolete regions to
                    ' AttribuerRegionAAdministrateur, even when it returns False.
                    If IsTechnicienSupprimable(listeRegions) Then
                        SupprimerTechnicien(tech)
                        GestionApplication.EcritLog(tech.NomPrenom & " a été supprimé")
                        aChange = True
                        ' SupprimerTechnicien logs its own errors instead of throwing, so the log
                        ' line, flag and folder removal still happen after a partial failure.
                        VerifierDonneesFTP(tech)

                    Else
                        Dim msg = GestionTraduction.Traduire("Un technicien désactivé depuis plus de trois ans devrait être supprimé mais il est administrateur du client : ") + vbCrLf
                        ' Only non-obsolete regions are listed, the same ones that made
                        ' IsTechnicienSupprimable return False.
                        For Each regionTech In listeRegions
                            If Not regionTech.Obsolete Then
                                msg += regionTech.Nom & vbCrLf
                            End If
                        Next
                        msg += GestionTraduction.Traduire("Si ce client n'est plus actif, il faut le désactiver sinon il faut modifier le responsable du client !")
                        FunctionsApplication.MsgBox(msg, MsgBoxStyle.OkOnly, Nothing)
                    End If
                End If
            Next
            ' One summary message after the loop instead of one per deleted technician.
            If aChange Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Des techniciens désactivés depuis plus de trois ans ont été supprimés (RGPD). Pensez à envoyer une mise à jour des techniciens pour une suppression globale ! "), MsgBoxStyle.OkOnly, Nothing)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try

    End Sub

    Private Function IsTechnicienSupprimable(listeRegions As List(Of Region)) As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim ret As Boolean = True
        ' The loop does not stop at the first active region, so every obsolete region is
        ' reassigned; an empty list returns True.
        For Each regionTech As Region In listeRegions
            If regionTech.Obsolete Then
                TechnicienRepository.AttribuerRegionAAdministrateur(regionTech.Code_region)
            Else
                ret = False
            End If
        Next
        Return ret

    End Function

    Private Sub NettoyerDonneesBase()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' Each statement deletes rows whose CODE_TECHNICIEN has no TECHNICIEN row; if one
            ' throws, the following ones are skipped.
            myBaseConnector.LanceRequete("DELETE from MODULE_REGIONAL_TECHNICIEN where CODE_TECHNICIEN not in (select CODE_TECHNICIEN from TECHNICIEN)")
            myBaseConnector.LanceRequete("DELETE from PRESENTATION_TECHNICIEN where CODE_TECHNICIEN not in (select CODE_TECHNICIEN from TECHNICIEN)")
            myBaseConnector.LanceRequete("DELETE from ACTION_CALCUL_TECHNICIEN where CODE_TECHNICIEN not in (select CODE_TECHNICIEN from TECHNICIEN)")
            myBaseConnector.LanceRequete("DELETE from ATELIER_TECHNICIEN where CODE_TECHNICIEN not in (select CODE_TECHNICIEN from TECHNICIEN)")
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try

    End Sub

    Private Sub RenvoieListeFichiersClient()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If CONNEXION_ADSL_OUVERTE Then
            _listeFichiersClient = New List(Of String)
        Else
            _listeFichiersClient = New List(Of String)
        End If

    End Sub

    Private Sub VerifierDonneesFTP(tech As Technicien)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If CONNEXION_ADSL_OUVERTE = True Then
            ' Shows the wait cursor while the server folder is checked and removed, then restores
            ' the arrow.
            Mouse.OverrideCursor = Cursors.Wait
            Dim sousDossierTech As String = TechnicienViewModel.GetSousDossierTechnicien(tech.NomPrenom)
            If IsDossierExiste(sousDossierTech) Then
                ' The folder path is built as /clients/ plus the technician subfolder plus a
                ' trailing slash.
                GestionConnexion.EffacerDossier("/clients/" & sousDossierTech & "/")
            End If
            Mouse.OverrideCursor = Cursors.Arrow
        End If

    End Sub

    Private Function IsDossierExiste(ByVal nom As String) As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' The match is case-insensitive and by substring: "Dupont" matches an entry
        ' "clients/DUPONT_J", and an empty or missing list gives False.
        Dim id As String = nom.ToLowerInvariant
        If Not IsNothing(_listeFichiersClient) Then
            If _listeFichiersClient.Count > 0 Then
                For Each f In _listeFichiersClient
                    If f.ToLowerInvariant.Contains(id) Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False

    End Function

    Private Sub SupprimerTechnicien(tech As Technicien)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' The technician row is removed last, after each dependent removal call; an exception
            ' stops the sequence and leaves the later steps undone, only logged.
            BaseRepository.EleveurRepository.NettoyerTechnicien(tech.Code_technicien)
            TechnicienRepository.SupprimerRegionsByTechnicien(tech.Code_technicien)
            TechnicienRepository.SupprimerAteliersByTechnicien(tech.Code_technicien)
            TechnicienRepository.SupprimerModulesByTechnicien(tech.Code_technicien)
            TechnicienRepository.SupprimerActionsCalcul(tech.Code_technicien)
            TechnicienRepository.SupprimerPresentationsByTechnicien(tech.Code_technicien)
            TechnicienRepository.SupprimerTechnicien(tech.Code_technicien)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try

    End Sub

End Class
