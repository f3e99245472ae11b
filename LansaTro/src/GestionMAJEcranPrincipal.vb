''' <summary>
''' Throttles the main screen's update check. SetupTimer starts the connection stopwatch while the
''' technician update is unverified. ValiderChargementMAJ, once the application is launched with
''' ADSL management on, waits until that stopwatch exceeds 60 seconds. It then re-reads the
''' connection state and either runs the technician and text update checks or restarts the
''' stopwatch.
''' </summary>
Public Class GestionMAJEcranPrincipal
    Public Shared Sub SetupTimer()
        If MAJ_TECHNICIEN_VERIFIE = False Then
            Stopwatch.StartTimerConnection()
        End If
    End Sub

    Public Shared Sub ValiderChargementMAJ()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Declarations.APPLICATION_LANCEE AndAlso GESTION_ADSL _
            AndAlso MAJ_TECHNICIEN_VERIFIE = False Then
            Dim timeOut As Long = Stopwatch.GetTimerConnectionInSeconds()
            GestionApplication.EcritLog(timeOut)
            If timeOut > 60 Then

                If GESTION_ADSL Then
                    CONNEXION_ADSL_OUVERTE = Services.Connexion.GestionConnexion.ConnexionInternetActive
                End If

                If CONNEXION_ADSL_OUVERTE Then
                    Dim gestionDonnees = New GestionMAJDonnees
                    gestionDonnees.VerifierMAJTechnicien(False)
                    gestionDonnees.VerifierMAJTxt()
                Else
                    Stopwatch.StartTimerConnection()
                End If
            End If
        End If
    End Sub
End Class
