' Runs the application commands that CommandesRepository reports as pending. Code 1 turns on
' regional module 1 in the INI file and rebuilds LISTE_MODULES; code 2 sends the database through
' GestionBase.SauveBaseInternet(False). Each command's state is saved after its handler. Both
' handlers catch their own errors, so an exception that reaches the outer catch comes from the
' repository calls. That exception ends the loop, and the remaining commands are neither applied
' nor saved.
Imports LansaTro.Evremex

Public Class GestionCommandes
    Public Sub New()
    End Sub

    Public Sub AppliquerCommandes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeCommands As List(Of CommandeAppli) = CommandesRepository.RenvoieListeCommandeAAppliquer()

            For Each commande As CommandeAppli In listeCommands
                Select Case commande.Code_commande_appli
                    Case 1
                        AppliquerCommandeOptionEvremex()

                    Case 2
                        AppliquerCommandeEnvoieBase()

                End Select

                ' This runs for unknown codes too, and after a handler that has only logged an
                ' error, because handlers never rethrow.
                CommandesRepository.SauvegardeEtatCommande(commande)
            Next

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

        End Try
    End Sub

    Private Sub AppliquerCommandeOptionEvremex()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try


            WritePrivateProfileString("MODULE_REGIONAL", "MODULE1", "OUI", NOM_FICHIER_INI)

            'mise à jour de la liste des modules
            LISTE_MODULES = New List(Of Integer)

            If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                For i As Integer = 1 To QUANTITE_MODULES

                    If LectureParametre("MODULE_REGIONAL", "MODULE" & i, "OUI", "", False, "") = "OUI" Then
                        LISTE_MODULES.Add(i)
                    End If
                Next
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

        End Try

    End Sub

    Private Sub AppliquerCommandeEnvoieBase()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Failures from the upload go to ErrorWithoutMessage and are not rethrown, so the
            ' outer catch handles only errors raised outside this call.
            Try
                GestionBase.SauveBaseInternet(False)

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

            End Try

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

        End Try
    End Sub
End Class
