Imports System.IO

''' <summary>
''' Imports an update archive the user picks (one received by mail, see EnvoieMajNotes): it is
''' copied into the application folder, where GestionMAJDonnees takes a mailed archive before the
''' site, and the technician and data updates are then run.
''' </summary>
Public Class ImporterFichierMAJ

    Public Sub LancerImport()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim choix As New Microsoft.Win32.OpenFileDialog With {.Filter = "Zip (*.zip)|*.zip", .Multiselect = False}
        If choix.ShowDialog() <> True Then Exit Sub

        Dim copie As String = REP_APPLI & "\" & Path.GetFileName(choix.FileName)
        Dim copieFaite As Boolean = Not String.Equals(Path.GetFullPath(choix.FileName), Path.GetFullPath(copie), StringComparison.OrdinalIgnoreCase)
        If copieFaite Then File.Copy(choix.FileName, copie, True)

        Dim gestion As New GestionMAJDonnees
        gestion.VerifierMAJTechnicien(False)
        gestion.VerifierMAJTxt()

        ' An archive still there was taken by no level: its name is not one of an update.
        If File.Exists(copie) Then
            If copieFaite Then File.Delete(copie)
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Ce fichier n'est pas un fichier de mise à jour !"))
        End If
    End Sub

End Class
