''' <summary>
''' Sends one subject and body to a list of technicians, called from EnvoieMailViewModel.Valider.
''' Valider stops at the first failed check (empty subject, empty body, empty list) with a
''' translated message box; VB string comparison treats Nothing as "", so a null subject or body is
''' rejected too. EnvoieMessages then logs and mails each technician whose Email is non-empty
''' through GestionMail.EnvoieMessageParMail, with no attachment and in silent mode. Because of
''' that, a failed recipient shows no dialog, and the closing "Envoi terminé" box appears whatever
''' the individual results were.
''' </summary>
Public Class EnvoieMailModel

    Friend Sub Valider(sujet As String, corps As String, listeElements As List(Of Technicien))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If sujet = "" Then
            MsgBox(GestionTraduction.Traduire("Vous devez saisir l'entête"))
            Exit Sub
        End If

        If corps = "" Then
            MsgBox(GestionTraduction.Traduire("Vous devez saisir un commentaire"))
            Exit Sub
        End If

        If listeElements.Count = 0 Then
            MsgBox(GestionTraduction.Traduire("Vous devez choisir au moins un technicien !"))
            Exit Sub
        End If

        Call EnvoieMessages(sujet, corps, listeElements)

    End Sub

    Private Sub EnvoieMessages(sujet As String, corps As String, listeElements As List(Of Technicien))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim cpt = 0

        For Each technicien In listeElements
            cpt = cpt + 1

            If technicien.Email <> "" Then
                GestionApplication.EcritLog(technicien.Email)
                GestionMail.EnvoieMessageParMail(technicien.Email, sujet, corps, "", False, True)
            End If
        Next

        MsgBox(GestionTraduction.Traduire("Envoi terminé !"))
    End Sub


End Class
