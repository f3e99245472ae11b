' A user control for sending a product to other technicians, either by mail to technicians picked
' in a tree or through a support mode given a folder path. Init must be called first: it stores
' the product, fills the technician tree according to the product's origin and starts in folder
' mode. The two option buttons switch which input panel is visible. On validation, EnvoyerFichier
' builds a PrepareEnvoieProduit from the current choices, and Valider is raised only if sending
' succeeds, while Fermer is raised whenever the close button is clicked.
Imports System.Windows
Imports System.Windows.Controls

Public Class EnvoieProduit
    Inherits UserControl

    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler

    ''' <summary>
    ''' Set by Init and read back by EnvoyerFichier, which casts it to Produit.
    ''' </summary>
    Private produitAEnvoyer As Object


    Public Sub New()

        ' Cet appel est requis par le concepteur.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitValiderFermer()
        ' The waiting overlay stays hidden except while EnvoyerFichier is sending.
        grdPatience.Visibility = Visibility.Collapsed
    End Sub

    Public Sub Init(produit As Produit)
        produitAEnvoyer = produit
        ' An origin of "R" limits the tree to the region's technicians, and any other origin loads
        ' every technician.
        If produitAEnvoyer.Origine = "R" Then
            treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTechinciensRegion()

        Else
            treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTousTechniciens(True)
        End If
        optSupport.IsChecked = True
        txtPath.Text = Declarations.REP_APPLI
        txtbTitre.Text = TraitementChaines.Traduire("Envoi produit ", False, False, "") & produitAEnvoyer.nom

        ' Setting IsChecked in code does not raise Click, so the handler is called directly to
        ' show the folder panel and hide the mail panel.
        OptSupportClick(optSupport, New RoutedEventArgs)

    End Sub

    Private Sub OptMailClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles optMail.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        grdMail.Visibility = Visibility.Visible
        grdSupport.Visibility = Visibility.Collapsed
    End Sub

    Private Sub OptSupportClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles optSupport.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        grdMail.Visibility = Visibility.Collapsed
        grdSupport.Visibility = Visibility.Visible
    End Sub

    Private Sub btnFermer_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent Fermer(ucBandeauButtons.btnFermer, New EventArgs)
    End Sub

    Private Sub btnValider_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' When sending fails, no event is raised and the control stays open with its current
        ' inputs.
        If EnvoyerFichier() Then
            RaiseEvent Valider(ucBandeauButtons.btnValider, New EventArgs)
        End If
    End Sub

    Private Sub btnParcoursir_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnParcoursir.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Using fldBrowser As New Forms.FolderBrowserDialog
            fldBrowser.Description = TraitementChaines.Traduire("Selectionner le répertoire temporaire", False, False, "")
            ' With an empty path, the dialog opens at its own default location.
            If txtPath.Text <> "" Then
                fldBrowser.SelectedPath = txtPath.Text
            End If
            If fldBrowser.ShowDialog() Then
                txtPath.Text = fldBrowser.SelectedPath
            End If
        End Using
    End Sub

    Private Function EnvoyerFichier() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim success As Boolean
        Dim technicienSource As Technicien = TechnicienModel.GetElementByCode(Declarations.CODE_TECHNICIEN_INI)
        ' DoEvents lets the overlay paint before the send blocks the UI thread, and the second
        ' call repaints once it is hidden.
        grdPatience.Visibility = Visibility.Visible
        Forms.Application.DoEvents()
        Dim pEP As New PrepareEnvoieProduit
        ' The message is a translated greeting, the full name of the technician whose code is
        ' CODE_TECHNICIEN_INI, translated instructions, and then the user's own comment.
        pEP.Commetaire = TraitementChaines.Traduire("Bonjour,", False, False, "") & vbCrLf & TraitementChaines.Traduire("un produit vous a été envoyé par un autre technicien", False, False, "") & " (" & technicienSource.Prenom & " " & technicienSource.Nom & "), " & TraitementChaines.Traduire("détachez le fichier joint sur votre bureau pour le récupérer dans CALTALIN au prochain démarrage", False, False, "") & vbCrLf & txtCommentaire.Text
        pEP.Produit = DirectCast(produitAEnvoyer, Produit)
        ' Mail mode takes its recipients from the tree, while support mode takes the folder path
        ' from txtPath.
        If optMail.IsChecked Then
            pEP.ModeEnvoie = New EnvoieProduitMail
            pEP.ListeTechniciens = TechniciensViewModel.RenvoieListeTechniciens(treeTechnicien.ItemsSource)
        Else
            pEP.ModeEnvoie = New EnvoieProduitSupport
            pEP.RepSupport = txtPath.Text
        End If
        success = pEP.Envoyer()
        grdPatience.Visibility = Visibility.Collapsed
        Forms.Application.DoEvents()
        Return success
    End Function

End Class
