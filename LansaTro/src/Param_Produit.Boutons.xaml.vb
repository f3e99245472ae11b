Imports System.Reflection
Imports LansaTro.Declarations

Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page

#Region "Boutons du bandeau"

    ''' <summary>
    ''' Opens the table of the products' nutrients; that page comes back to this one when closed.
    ''' </summary>
    Private Sub BtnAfficherListeClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherListeClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim liste As New Param_Nutriments_Produits
        liste.Init(Me, EcranProduitEnCours)
        AfficherPage(liste)
    End Sub

    ''' <summary>
    ''' Opens the archiving of the farm products; that page reloads this list when closed.
    ''' </summary>
    Private Sub BtnArchiverClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnArchiverClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim archivage As New SuppressionProduit
        archivage.Init(Me)
        ' Switches the archiving page to its archiving tab before it is displayed.
        archivage.tabCtrlProduits.SelectedItem = archivage.tabArchivage
        AfficherPage(archivage)
    End Sub

    ''' <summary>
    ''' Navigates inside the hosting frame when this page has a NavigationService. Otherwise it
    ''' opens the page in a modal WindowVide owned by the main window, and ShowDialog blocks here
    ''' until that window closes.
    ''' </summary>
    Private Sub AfficherPage(page As System.Windows.Controls.Page)
        If Not IsNothing(NavigationService) Then
            NavigationService.Navigate(page)
        Else
            Dim fenetre As New WindowVide With {.Owner = Declarations.MyMainWindow, .Content = page}
            fenetre.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' In list mode this returns the row selected in lvProduit, which is Nothing when no row is
    ''' selected. In every other state it returns the view model's current product, so export and
    ''' Libra act on whatever the user is looking at.
    ''' </summary>
    Private Function ProduitAffiche() As Object
        If _ecranEnCours = EtatEcran.CONSULTATION_LISTE Then Return lvProduit.SelectedItem
        Return ViewModel.ProduitEnCours
    End Function

    Private Sub BtnExportClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnExportClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The send panel gets the displayed product before it is shown. OptEnvoieProduitFermer
        ' hides it again.
        optEnvoieProduit.Init(ProduitAffiche())
        BorderEnvoieProduit.Visibility = Visibility.Visible
    End Sub

    Private Sub BtnLibraClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnLibraClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Uses the same list-or-file product choice as the export button.
        ViewModel.GenererFichierLibra(ProduitAffiche())
    End Sub

    ''' <summary>
    ''' Handles both Fermer and Valider, so closing and validating the send panel both end by
    ''' collapsing it.
    ''' </summary>
    Private Sub OptEnvoieProduitFermer(sender As Object, e As EventArgs) Handles optEnvoieProduit.Fermer, optEnvoieProduit.Valider
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' EnvoieProduit sends the file itself before raising Valider.
        BorderEnvoieProduit.Visibility = Visibility.Collapsed
    End Sub

#End Region

#Region "Boutons de la fiche"

    Private Sub BtnCopierProduitEleveurClick(sender As Object, e As RoutedEventArgs) Handles btnCopierProduitEleveur.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ViewModel.CopierProduit()
    End Sub

    ''' <summary>
    ''' "Détacher" cuts the link to the product of origin; "Modifier origine" (origin required)
    ''' shows the copy from an existing product, which sets the new origin.
    ''' </summary>
    Private Sub BtnDetacherClick(sender As Object, e As RoutedEventArgs) Handles btnDetacher.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The mode is read from the button caption that BtnAfficherFicheClick sets, so this text
        ' must match that translated caption. Otherwise the click falls through to the detach
        ' question.
        If btnDetacher.Content = Traduire("Modifier origine") Then
            grdCopierDepuis.Visibility = Visibility.Visible
            Exit Sub
        End If
        ' Only Yes removes the origin. Any other answer leaves the product and the screen
        ' unchanged.
        If FunctionsApplication.MsgBox(Traduire("Attention, vous allez perdre le lien entre ce produit et son produit d'origine, ") &
                                       Traduire("il ne sera plus mis à jour automatiquement. ") &
                                       Traduire(" Voulez-vous vraiment faire cela  ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ViewModel.ProduitEnCours.SupprimerOrigine()
            ' After the origin is removed, its label is cleared and its grid hidden. The copy-from
            ' grid is offered instead, and the save button is re-evaluated because the product now
            ' differs.
            lblProduitOrigine.Text = ""
            grdOrigine.Visibility = Visibility.Collapsed
            grdCopierDepuis.Visibility = Visibility.Visible
            AfficherEnregistrerSiModifie()
        End If
    End Sub

    Private Sub BtnEleveurCommunClick(sender As Object, e As RoutedEventArgs) Handles btnEleveurCommun.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' When no common farmer is returned, the combo keeps its current selection.
        Dim commun As Eleveur = EleveurViewModel.GetEleveurCommun()
        If Not IsNothing(commun) Then InitCboEleveur(commun.Code_eleveur)
    End Sub

    Private Sub BtnParamMinerauxClick(sender As Object, e As RoutedEventArgs) Handles btnParamMineraux.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The mineral settings control is initialised with the current product before its border
        ' is shown.
        ucParametresMineraux.Init(ViewModel.ProduitEnCours)
        BorderParametresMineraux.Visibility = Visibility.Visible
    End Sub

    Private Sub UcParametresMinerauxFermer(sender As Object, e As EventArgs) Handles ucParametresMineraux.Fermer
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Closing only hides the border and does not re-check the save button, unlike
        ' UcParametresMinerauxValider.
        BorderParametresMineraux.Visibility = Visibility.Collapsed
    End Sub

    Private Sub UcParametresMinerauxValider(sender As Object, e As EventArgs) Handles ucParametresMineraux.Valider
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' ParametresMineraux has already written the choices into the product.
        BorderParametresMineraux.Visibility = Visibility.Collapsed
        ' The mineral choices may have changed the product, so the save button is shown or hidden
        ' again.
        AfficherEnregistrerSiModifie()
    End Sub

    ''' <summary>
    ''' Selects in the combo the farmer, or the category, that has this code.
    ''' </summary>
    Private Sub InitCboEleveur(codeEleveur As Integer)
        ' Items are read through late binding on Code_eleveur, so an item without that member
        ' fails at run time. The first matching item is selected, and when no item matches the
        ' selection stays as it was.
        For Each eleveurListe In cboEleveur.Items
            If eleveurListe.Code_eleveur = codeEleveur Then
                cboEleveur.SelectedItem = eleveurListe
                Exit Sub
            End If
        Next
    End Sub

    Private Sub InitCboCategorie(codeCategorie As Integer)
        ' Same scan as InitCboEleveur, on Code_categorie. The first match wins and no match leaves
        ' the selection unchanged.
        For Each categorieListe In cboCategorie.Items
            If categorieListe.Code_categorie = codeCategorie Then
                cboCategorie.SelectedItem = categorieListe
                Exit Sub
            End If
        Next
    End Sub

    Private Sub AfficherEnregistrerSiModifie()
        ' The save button is visible only while ModificationApportee reports unsaved changes.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

#End Region

End Class
