Imports System.IO
Imports Ionic.Zip

''' <summary>
''' Sends the technical reference documents of the current language to the site, where
''' GestionMAJAppuis fetches them: the folder REP_TRADUCTION\appuis\LANGUE_TXT zipped under
''' GestionMAJAppuis.RenvoieNomArchive, then its date file, both into appuis/LANGUE_TXT.
''' </summary>
Partial Public Class MAJAppuis
    Inherits Page

    Public Sub New()
        InitializeComponent()
        ucBandeauButtons.InitValiderFermer()
        GestionApplication.TraduireForm(Me)
        lblMessage.Text = REP_TRADUCTION & "\appuis\" & LANGUE_TXT
    End Sub

    Private Sub BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim repAppuis As String = REP_TRADUCTION & "\appuis\" & LANGUE_TXT
        If Not Directory.Exists(repAppuis) OrElse Directory.GetFiles(repAppuis).Count = 0 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Aucun appui technique à envoyer !"))
            Exit Sub
        End If
        Dim repDestination As String = Connexion.ControleURLAccessibleEcriture(URLEcriture.Synchronisation)
        If repDestination = "" Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Le site FTP n'est pas accessible, impossible de continuer !"))
            Exit Sub
        End If

        Dim nomArchive As String = GestionMAJAppuis.RenvoieNomArchive()
        Dim nomFichierDate As String = GestionMAJAppuis.RenvoieNomFichierMaj()
        Try
            If File.Exists(REP_TEMP & nomArchive) Then File.Delete(REP_TEMP & nomArchive)
            Using zip As New ZipFile()
                zip.AddDirectory(repAppuis, String.Empty)
                zip.Save(REP_TEMP & nomArchive)
            End Using
            ' The first line is the date GestionMAJAppuis compares with the one in the ini file.
            File.WriteAllText(REP_TEMP & nomFichierDate, Date.Now.ToString & vbNewLine)

            ' Written where GestionMAJAppuis reads them (the synchronisation connection). The date
            ' file goes after the archive, so it never announces an archive not yet there.
            If Connexion.EcritureFichier(REP_TEMP & nomArchive, nomArchive, "appuis/" & LANGUE_TXT, True) AndAlso
               Connexion.EcritureFichier(REP_TEMP & nomFichierDate, nomFichierDate, "appuis/" & LANGUE_TXT, True) Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Envoi effectué !"))
            Else
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Le site FTP n'est pas accessible, impossible de continuer !"))
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

End Class
