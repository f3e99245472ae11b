' A page lets the user pick technicians from a grid and send each of them a centralisation request
' file. The constructor loads the technician list and selects the "leave" option by default.
' Validating writes one temporary TOUT.TXT holding today's date, followed by OUI or NON depending
' on the option chosen, then uploads that same file into each selected technician's folder on the
' writable site. Double-clicking a row opens that technician's settings form in a modal window.
Imports System.IO
Imports System.Windows.Input

Partial Public Class DemandeCentralisation

#Region "initialisation"

    Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Initialisations spécifiques.
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

        'Traduire les contrôles avec des variables externes
        GestionApplication.TraduireForm(Me)
        'Appel de la procédure qui initialise les options standards des boutons Valider et Fermer de la barre de commandes
        ucBandeauButtons.InitValiderFermer()

        ChargerListeTechniciens()
        ' With this default option, the file sent holds only the date line.
        optLaisser.IsChecked = True

    End Sub

    Private Sub ChargerListeTechniciens()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Mouse.OverrideCursor = Cursors.Wait

        'Sélection du ou des techniciens à traiter
        Dim listeTechniciens As List(Of Technicien) = TechnicienModel.GetListeElements(False, Nothing)

        ' All region links are loaded once, so the loop below filters an in-memory list instead of
        ' querying once per technician.
        Dim rt As List(Of RegionTechnicien) = (From regTech In db.RegionTechnicien Select regTech).ToList

        For Each technicien In listeTechniciens
            ' If a technician has several regions, the first link found wins; with none, r is
            ' Nothing and NomPremierRegion is left unchanged.
            Dim r = (From b In rt Where b.Code_technicien = technicien.Code_technicien Select b.RegionX).FirstOrDefault
            If Not IsNothing(r) Then
                technicien.NomPremierRegion = r.Nom
            End If
        Next

        dgTechniciens.ItemsSource = listeTechniciens

        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

#End Region

#Region "Boutons de la barre d'outils (Valider, Fermer)"

    Private Sub BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim nomDossierTechnicien As String
        Dim aParcourir As String
        Dim URLSolvivia As String

        If dgTechniciens.SelectedItems.Count = 0 Then
            MsgBox(TraitementChaines.Traduire("Commencez par sélectionner des techniciens !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        Mouse.OverrideCursor = Cursors.Wait

        ' An empty result means no writable site was reached, so the cursor is reset before
        ' leaving, or the wait cursor would remain.
        URLSolvivia = Connexion.ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau)
        If URLSolvivia = "" Then
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(TraitementChaines.Traduire("Tous les sites ne sont pas accessibles, impossible de continuer !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        ' The file is overwritten on each validation and closed before the loop, so every selected
        ' technician receives identical content.
        Dim fTout = New StreamWriter(REP_TEMP & "TOUT.TXT")
        fTout.WriteLine(Date.Now.ToShortDateString)
        If optAjouter.IsChecked Then fTout.WriteLine("OUI")
        If optAnnuler.IsChecked Then fTout.WriteLine("NON")
        fTout.Close()

        For Each technicien As Technicien In dgTechniciens.SelectedItems
            ' Technicians missing a last name or first name are skipped without any message.
            If technicien.Nom IsNot Nothing And technicien.Prenom IsNot Nothing Then
                ' Example: Nom "Le Gall" and Prenom "Jean Marc" give "legalljeanmarc", so the
                ' target is /clients/legalljeanmarc/TOUT.TXT.
                nomDossierTechnicien = Replace(technicien.Nom.ToLower & technicien.Prenom.ToLower, " ", "")
                aParcourir = "/clients/" & nomDossierTechnicien & "/" & "TOUT.TXT"
                ' A failed upload only warns for that technician; the loop continues, and the
                ' closing message appears even if some uploads failed.
                If Not Connexion.EcritureFichier(REP_TEMP & "TOUT.TXT", aParcourir, URLSolvivia, False) Then
                    MsgBox(technicien.Nom & " " & technicien.Prenom & " : " & TraitementChaines.Traduire("Impossible d'envoyer la demande à ce technicien !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
        Next

        Mouse.OverrideCursor = Cursors.Arrow
        MsgBox(TraitementChaines.Traduire("Envoi des demandes de centralisatrion terminé !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

    End Sub

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        'Navigation vers une page vide
        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

    Private Sub DgTechniciens_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgTechniciens.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If Not IsNothing(dgTechniciens.SelectedItem) Then

            ' SelectedItem is an Object, so Code_technicien is resolved late-bound at run time.
            Dim idTechnicien As Long = dgTechniciens.SelectedItem.Code_technicien

            'Affichage de la fiche de paramétrage du technicien
            Dim fiche As New Param_Technicien
            Dim wc As WindowVide

            ' The technician is reloaded by code rather than taken from the grid row.
            Dim technicien = TechnicienModel.GetElementByCode(idTechnicien)
            fiche.Init(Me, technicien)

            wc = New WindowVide

            wc.Owner = MyMainWindow
            wc.Content = fiche

            ' ShowDialog blocks this page until the owned window is closed.
            wc.ShowDialog()

        End If

    End Sub

#End Region

End Class
