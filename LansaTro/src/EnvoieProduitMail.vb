''' <summary>
''' Mails the prepared product archive to the chosen technicians. ValiderEnvoie rejects a missing or
''' empty technician list. EnvoyerProduit sends the archive to each technician that has an address
''' and shows one success message if any send worked.
''' </summary>
Public Class EnvoieProduitMail
    Implements IEnvoieProduit

    Public Sub EnvoyerProduit(ByVal preparation As PrepareEnvoieProduit) Implements IEnvoieProduit.EnvoyerProduit
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Set once any send succeeds, so several recipients still produce a single success box. No
        ' box appears if every send fails or no technician has an address.
        Dim technicienEnvoye As Boolean = False
        For Each tech In preparation.ListeTechniciens
            ' Each technician without an address gets their own warning and is skipped; the loop
            ' carries on.
            If tech.Email = "" Then
                MsgBox(tech.Prenom & " " & tech.Nom & Traduire(" : pas d'Email saisi !"))
            Else
                ' The attachment path joins ArchivePath and ArchiveName with no separator, so
                ' ArchivePath has to end with one.
                If EnvoieMessageParMail(tech.Email, "Email " & NOM_APPLI & " - " & Date.Now.ToShortDateString, preparation.Commetaire, preparation.ArchivePath & preparation.ArchiveName) Then technicienEnvoye = True
            End If
        Next
        If technicienEnvoye Then
            MsgBox(Traduire("Fichiers envoyés !"))
        End If
    End Sub

    Public Function ValiderEnvoie(ByVal preparation As PrepareEnvoieProduit) As Boolean Implements IEnvoieProduit.ValiderEnvoie
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(preparation.ListeTechniciens) OrElse preparation.ListeTechniciens.Count = 0 Then
            MsgBox(Traduire("Choisissez des techniciens !"))
            Return False
        End If
        Return True
    End Function
End Class
