Imports System.IO
Imports WinSCP
''' <summary>
''' Runs when the application closes and decides whether to centralise data with the server.
''' Centralisation is attempted only when the Synchro interface is active, the technician from the
''' ini matches the one in the database and the session is not a developer one. With an ADSL
''' connection that tests live, VerifierStatutCentralisation fetches the status file, and
''' CENTRALISATION then triggers VerifieCentralisation in mode 0 and, only if that succeeds, mode 1.
''' Sessions that do not centralise instead purge products whose statut is 3.
''' </summary>
Public Class GestionCentralisation
 
    Friend Shared Sub BeforeApplicationClosed()

        Dim statut_centralisation As String
        ' Stays False unless Synchro is on and the ini technician equals the base technician
        ' outside developer mode.
        Dim Faire_Centralisation As Boolean = False

        If GestionInterfaces.ApplicationJalveLio.Synchro Then
            If NOM_TECHNICIEN_INI = NOM_TECHNICIEN_BASE And Not DEVELOPPEUR Then
                Faire_Centralisation = True
            End If
        End If

        If Faire_Centralisation Then

            If CONNEXION_ADSL Then
                ' The shared flag is refreshed from a live test on every close, so a connection
                ' lost since startup is noticed here.
                CONNEXION_ADSL_OUVERTE = Services.Connexion.GestionConnexion.ConnexionInternetActive()

                If CONNEXION_ADSL_OUVERTE Then

                    ' Returns "" when the server is unreachable, otherwise "TOUT.TXT"; if the file
                    ' was downloaded, the call shuts the application down and does not come back
                    ' here.
                    statut_centralisation = VerifierStatutCentralisation()

                    If CENTRALISATION Then
                        If GestionCentralisation1.VerifieCentralisation(statut_centralisation, 0, False, False) Then
                            GestionCentralisation1.VerifieCentralisation(statut_centralisation, 1, False, False)

                        End If
                    End If
                End If
            End If


        Else
            ' Products with statut 3 are deleted only for sessions that skip centralisation.
            NettoyerProduitsCentralisation()
        End If

        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow


    End Sub


    Private Shared Function VerifierStatutCentralisation() As String
        Dim line As String
        Dim NomFic As String = ""

        Dim resultat_test_connection As String

        ' An empty result means the server could not be reached, and the function then returns "".
        resultat_test_connection = ControleURLAccessibleLecture()

        If resultat_test_connection <> "" Then

            ' Example: a technician name "Ab Cd~" becomes the folder "clients/abcd".
            Dim NomTech As String = LCase(Replace(NOM_TECHNICIEN_BASE, " ", ""))
            NomTech = Replace(NomTech, "~", "")
            NomFic = "TOUT.TXT"

            ' The old copy is removed first, so finding the file afterwards proves this download
            ' produced it.
            If Dir(REP_TEMP & "TOUT.TXT") <> "" Then Kill(REP_TEMP & "TOUT.TXT")

            Dim res2 As Boolean = LectureFichier("clients/" & NomTech, NomFic, REP_TEMP, True)

            If Dir(REP_TEMP & "TOUT.TXT") <> "" Then

                Dim Centralisation_Depart As String = ""
                Using reader_client_file As New StreamReader(REP_TEMP & "TOUT.TXT")
                    ' The first line is skipped; only an exact "OUI" on the second line sets
                    ' CENTRALISATION, and any other text clears it.
                    line = reader_client_file.ReadLine()


                    If Not reader_client_file.EndOfStream Then
                        Centralisation_Depart = reader_client_file.ReadLine()
                        If Centralisation_Depart = "OUI" Then
                            CENTRALISATION = True
                        Else
                            CENTRALISATION = False

                        End If
                        ' A failed save is ignored, and the in-memory CENTRALISATION still holds
                        ' the new value.
                        Try
                            PARAM_APPLI.Centralisation = CENTRALISATION
                            db.SubmitChanges()
                        Catch ex As Exception

                        End Try

                    End If

                End Using


                ' A file with fewer than two lines leaves Centralisation_Depart empty, so it takes
                ' the mode 2 branch just as "OUI" does.
                If Centralisation_Depart <> "NON" Then
                    GestionCentralisation1.VerifieCentralisation(NomFic, 2, True, False)
                Else
                    If GestionCentralisation1.VerifieCentralisation(NomFic, 0, False, False) Then
                        GestionCentralisation1.VerifieCentralisation(NomFic, 1, False, False)
                    End If

                End If

                ' End stops the process right after the shutdown request, so the Return below is
                ' reached only when no file arrived.
                System.Windows.Application.Current.Shutdown()
                End

            End If
        End If

        Return NomFic

    End Function

    Sub New()

    End Sub

    Public Shared Sub NettoyerProduitsCentralisation()

        ' PRODUIT is listed last, after the five tables named after it.
        Dim listetables() As String = {"COMPOSITION_PRODUIT", "TYPE_PRIX_PRODUIT", "NUTRIMENT_PRODUIT", "PRODUIT_TYPE_FOURRAGE", "PRODUIT_OBJECTIF_MINERAL",
                                      "PRODUIT"}

        For Each tab As String In listetables
            ' CStr(CByte(3)) yields "3", so each statement deletes the rows whose statut is 3.
            myBaseConnector.LanceRequete("delete from " & tab & " where statut = " & CStr(CByte(3)))
        Next

    End Sub

End Class
