' WPF page for choosing which Eolia products are linked to an ITK step for a given country and
' region, and which of those links are defaults. The user picks a type, a step, a country and a
' region, and OK turns on only when all four are set. OK fills the product grid, flagging each
' product from the stored link rows, and checkbox clicks edit those flags in place, with at most
' four defaults. Saving replaces the stored links for that step, country and region. Whether
' grdChoixEtape is enabled decides whether Close leaves the page or goes back to the selection
' panel.
Imports LansaTro.Declarations
Imports System.Windows.Media.Animation
Imports System.Windows.Interop
Imports System.Globalization.CultureInfo
Imports LansaTro.FunctionsApplication
Imports System.Reflection
Imports System.Windows.Threading

Class Param_Eolia_ITK

#Region "Variables"
    ''' <summary>
    ''' Deferred query over db ordered by Nom; it runs when cboType enumerates it, and each selected
    ''' TypeITK supplies the step list.
    ''' </summary>
    Private ListeTypesITK As IOrderedQueryable(Of TypeITK)
    Private ListeEtapes As IOrderedQueryable(Of EtapeITK)
    ''' <summary>
    ''' Set by AfficherEcran; the constructor starts it at CONSULTATION_LISTE.
    ''' </summary>
    Private EcranEnCours As EtatEcran
    ''' <summary>
    ''' EoliaITKEnCours and EoliaITKSource are rebuilt on each load, and both receive the same
    ''' products flagged as adapted.
    ''' </summary>
    Private EoliaITKEnCours As List(Of ProduitEolia)
    Private EoliaITKSource As List(Of ProduitEolia)

    ''' <summary>
    ''' Products currently marked as default; ChkParDefautClick caps it at four and ChkAdapteClick
    ''' removes unchecked products.
    ''' </summary>
    Private ListeProduitsEoliaParDefaut As List(Of ProduitEolia)
#End Region


#Region "Initialisation de la page"

    ''' <summary>
    ''' Order matters: AfficherEcran hides the product grid before any data loads, and
    ''' ChargerListePays preselects a country, which raises CboPaysSelectionChanged and so loads the
    ''' regions too.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        'Le ressources
        Call TraduireForm(Me)

        EoliaITKEnCours = New List(Of ProduitEolia)

        'Initialisation du bandeau des boutons
        Call ucBandeauButtons.InitFermer()


        'Initialisation de l'affichage par défaut
        Call AfficherEcran(EtatEcran.CONSULTATION_LISTE)


        'Chargement la liste des types ITK
        Call ChargerListeType()


        'Chargement la liste des pays
        Call ChargerListePays()
    End Sub


    Public Sub ChargerListeType()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Try
            'Suppression de la liste
            Me.cboType.ItemsSource = Nothing

            'Récupération de la liste de la table 
            ListeTypesITK = From typ As TypeITK In db.TypeITK Select typ Order By typ.Nom

            'Assignation du datasource de la combobox sur la liste
            Me.cboType.ItemsSource = ListeTypesITK

        Catch ex As Exception
            Call ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    Private Sub ChargerListePays()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Try
            Dim CurrentListePays As New List(Of Pays)

            ' Country code 1 is preselected below; if no country has that code, nothing is
            ' selected and the region list falls back to all regions.
            CurrentListePays.AddRange(PaysViewModel.GetListeElements)


            Me.cboPays.ItemsSource = CurrentListePays


            For Each currentPays As Pays In Me.cboPays.ItemsSource
                If currentPays.Code_pays = 1 Then
                    Me.cboPays.SelectedItem = currentPays
                    Exit For
                End If
            Next

        Catch ex As Exception
            Call ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    Private Sub ChargerListeRegions()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Try
            Dim CurrentListeRegions As New List(Of Region)

            ' SelectedItem is an Object, so Code_pays is read by late binding; without a country,
            ' GetListeElements(False) supplies the regions instead.
            If Not IsNothing(Me.cboPays.SelectedItem) Then

                CurrentListeRegions.AddRange(RegionModel.GetListeElementsByPays(Me.cboPays.SelectedItem.Code_pays))
            Else
                CurrentListeRegions.AddRange(RegionModel.GetListeElements(False))

            End If


            Me.cboRegion.ItemsSource = CurrentListeRegions

        Catch ex As Exception
            Call ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub


    Private Sub ChargerListeEolia()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Try
            ' Disabling grdChoixEtape marks the page as being in edit mode; BtnFermerClick tests
            ' this to choose between leaving the page and returning to selection.
            Me.grdChoixEtape.IsEnabled = False
            Me.grdEoliaITK.Visibility = Windows.Visibility.Visible

            ' Every product of the region and country is shown, not only the adapted ones; the
            ' casts assume OK was enabled, so all combos have a selection.
            Dim CurrentListeProduitsEoliaFrance As List(Of ProduitEolia) = ProduitEoliaViewModel.GetListeElementsByRegion(CType(Me.cboRegion.SelectedItem, Region).Code_region, CType(Me.cboPays.SelectedItem, Pays).Code_pays)

            Dim idProdEoliaAdaptes As New List(Of Integer)

            ' Codes of products linked to the selected step, country and region; the Par_defaut
            ' query below is the subset of these flagged as default.
            Dim Listeproduitsadaptes = (From prodet As ProduitEoliaEtapeITK In db.ProduitEoliaEtapeITK _
                                       Where prodet.Code_etape_itk = CType(cboEtape.SelectedItem, EtapeITK).Code_etape_ITK _
                                       And prodet.Code_pays = CType(cboPays.SelectedItem, Pays).Code_pays _
                                       And prodet.Code_region = CType(cboRegion.SelectedItem, Region).Code_region _
                                       Select prodet.Code_produit_eolia)


            If Listeproduitsadaptes.Count > 0 Then
                idProdEoliaAdaptes = Listeproduitsadaptes.ToList()
            End If


            Dim idProdEoliaParDefaut As New List(Of Integer)

            Dim ListeproduitsParDefaut = (From prodet As ProduitEoliaEtapeITK In db.ProduitEoliaEtapeITK _
                                       Where prodet.Code_etape_itk = CType(cboEtape.SelectedItem, EtapeITK).Code_etape_ITK _
                                       And prodet.Par_defaut = True _
                                       And prodet.Code_pays = CType(cboPays.SelectedItem, Pays).Code_pays _
                                       And prodet.Code_region = CType(cboRegion.SelectedItem, Region).Code_region _
                                       Select prodet.Code_produit_eolia)


            If ListeproduitsParDefaut.Count > 0 Then
                idProdEoliaParDefaut = ListeproduitsParDefaut.ToList()
            End If


            EoliaITKSource = New List(Of ProduitEolia)
            EoliaITKEnCours = New List(Of ProduitEolia)
            ListeProduitsEoliaParDefaut = New List(Of ProduitEolia)


            ' Example: region products A, B, C with links for A (default) and B: A gets EstAdapte
            ' and EstParDefaut True and enters the default list, B is adapted but not default, C
            ' gets EstAdapte False.
            For Each prode As ProduitEolia In CurrentListeProduitsEoliaFrance

                If idProdEoliaAdaptes.Contains(prode.Code_produit_eolia) Then


                    prode.EstAdapte = True


                    If idProdEoliaParDefaut.Contains(prode.Code_produit_eolia) Then
                        prode.EstParDefaut = True
                        ListeProduitsEoliaParDefaut.Add(prode)
                    Else
                        prode.EstParDefaut = False
                    End If

                    EoliaITKSource.Add(prode)
                    EoliaITKEnCours.Add(prode)
                Else

                    prode.EstAdapte = False

                End If
            Next

            ' The grid gets a new list of all region products; SauvegarderProduitsITK later reads
            ' the edited flags back from this ItemsSource.
            Me.dgProduitsEolia.ItemsSource = CurrentListeProduitsEoliaFrance.ToList()

        Catch ex As Exception
            Call ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Hiding the Save button on success matters because BtnFermerClick treats a visible Save
    ''' button as unsaved changes.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        If Not SauvegarderProduitsITK() Then Return False

        Call ucBandeauButtons.CacherBtnEnregistrer()


        ' Save errors are caught and reported inside SauvegarderProduitsITK; this returns False
        ' when the save failed, so callers stay on the editor.
        Return True

    End Function

    ''' <summary>
    ''' Builds one link row per grid product whose EstAdapte is True, carrying its EstParDefaut;
    ''' products left unadapted produce no row.
    ''' </summary>
    Private Function SauvegarderProduitsITK() As Boolean

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Dim listeProduitsEolia As New List(Of ProduitEoliaEtapeITK)
            For Each pEolia As ProduitEolia In Me.dgProduitsEolia.ItemsSource
                If pEolia.EstAdapte Then
                    Dim produitEoliaEtapeITK As New ProduitEoliaEtapeITK

                    produitEoliaEtapeITK.Code_produit_eolia = pEolia.Code_produit_eolia
                    produitEoliaEtapeITK.Code_etape_itk = CType(cboEtape.SelectedItem, EtapeITK).Code_etape_ITK
                    produitEoliaEtapeITK.Code_pays = CType(cboPays.SelectedItem, Pays).Code_pays
                    produitEoliaEtapeITK.Code_region = CType(cboRegion.SelectedItem, Region).Code_region
                    produitEoliaEtapeITK.Par_defaut = pEolia.EstParDefaut
                    listeProduitsEolia.Add(produitEoliaEtapeITK)
                End If
            Next

            ' The stored links for this step, region and country are deleted and submitted before
            ' any insert is queued, within one transaction. Saving therefore replaces the whole set,
            ' and a product left unchecked is simply not recreated.
            Dim connexionOuverteIci As Boolean = DebuterTransaction()
            ' The flag from DebuterTransaction is passed to FinirTransaction in the Finally, so
            ' cleanup runs both after a commit and when an exception escapes toward the outer
            ' Catch.
            Try
                db.ProduitEoliaEtapeITK.DeleteAllOnSubmit(From pe As ProduitEoliaEtapeITK In db.ProduitEoliaEtapeITK Where pe.Code_etape_itk = CType(cboEtape.SelectedItem, EtapeITK).Code_etape_ITK And pe.Code_region = CType(cboRegion.SelectedItem, Region).Code_region And pe.Code_pays = CType(cboPays.SelectedItem, Pays).Code_pays)
                db.SubmitChanges()

                For Each prodetITK In listeProduitsEolia
                    prodetITK.Statut = 1
                    db.ProduitEoliaEtapeITK.InsertOnSubmit(prodetITK)
                Next

                db.SubmitChanges()
                ' Commit is reached only when both SubmitChanges calls succeed; any exception
                ' skips it and ends in the outer Catch, which returns False.
                db.Transaction.Commit()
            Finally
                FinirTransaction(connexionOuverteIci)
            End Try

            Return True

        Catch ex As Exception
            Call ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

            ' The error is reported first, then DiscardInsertsAndDeletes runs, and False keeps the
            ' caller in the editor.
            Call DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

#End Region

#Region "Evènements du bandeau de boutons"
    ''' <summary>
    ''' On success the Save button is already hidden, so the reused close handler returns to the
    ''' selection panel without prompting.
    ''' </summary>
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        If EnregistrerModifications() Then


            Call BtnFermerClick(Me.ucBandeauButtons.btnFermer, New RoutedEventArgs)

        End If

    End Sub

    ''' <summary>
    ''' In selection mode Close navigates to an empty page; in edit mode it prompts if changes are
    ''' pending, then re-enables the selection panel and hides the grid.
    ''' </summary>
    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        If Me.grdChoixEtape.IsEnabled Then

            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        Else


            If Me.ucBandeauButtons.btnEnregistrer.Visibility = Windows.Visibility.Visible Then

                ' Yes saves and stays in the editor if saving fails, Cancel stays without changes,
                ' and No hides Save and clears the DataContext before returning to selection.
                Dim reponse As Integer = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)

                If reponse = MsgBoxResult.Yes Then

                    If Not EnregistrerModifications() Then
                        Exit Sub
                    End If

                ElseIf reponse = MsgBoxResult.Cancel Then

                    Exit Sub
                Else

                    Call ucBandeauButtons.CacherBtnEnregistrer()

                    Me.DataContext = Nothing
                End If
            End If

            Me.grdChoixEtape.IsEnabled = True
            Me.grdEoliaITK.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Records the state, collapses the product grid and lets the button band refresh its action
    ''' buttons.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        EcranEnCours = newEcran

        Me.grdEoliaITK.Visibility = Windows.Visibility.Collapsed

        Call ucBandeauButtons.MiseAJourAffichageBoutonAction()

    End Sub

#End Region


#Region "Evènements des contrôles"
    ''' <summary>
    ''' Unchecking also drops the product from the default list so that the four-default limit
    ''' counts only adapted products; the Refresh makes the grid re-read the changed properties.
    ''' </summary>
    Private Sub ChkAdapteClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Call ucBandeauButtons.AfficherBtnEnregistrer()
        ' The checkbox binding is OneWay, so the click has to copy IsChecked back to the item
        ' itself. The row is taken from the clicked checkbox's data context.
        Dim produit As ProduitEolia = CType(CType(sender, CheckBox).DataContext, ProduitEolia)
        ' IsChecked.Value needs a non-null value, so the checkbox must stay two-state.
        produit.EstAdapte = CType(sender, CheckBox).IsChecked.Value

        If Not produit.EstAdapte Then
            ListeProduitsEoliaParDefaut.Remove(produit)
        End If
        Call Me.dgProduitsEolia.Items.Refresh()

    End Sub


    ''' <summary>
    ''' Example: with four defaults already listed, checking a fifth resets the box to False, shows
    ''' the message and leaves the list at four; EstParDefaut is then read from the reset box and is
    ''' False.
    ''' </summary>
    Private Sub ChkParDefautClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Call ucBandeauButtons.AfficherBtnEnregistrer()
        Dim produit As ProduitEolia = CType(CType(sender, CheckBox).DataContext, ProduitEolia)

        If CType(sender, CheckBox).IsChecked.GetValueOrDefault Then

            If ListeProduitsEoliaParDefaut.Count = 4 Then
                CType(sender, CheckBox).IsChecked = False
                System.Windows.MessageBox.Show(Traduire("Vous ne pouvez choisir que 4 produits", False, False, ""), NOM_APPLI_AFFICHAGE)
            Else

                ListeProduitsEoliaParDefaut.Add(produit)
            End If
        Else
            ListeProduitsEoliaParDefaut.Remove(produit)
        End If
        ' Read after any reset above, so the item matches what the checkbox finally shows.
        produit.EstParDefaut = CType(sender, CheckBox).IsChecked.Value

        Call Me.dgProduitsEolia.Items.Refresh()
    End Sub


    Private Sub CboTypeSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboType.SelectionChanged

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        If Not IsNothing(Me.cboType.SelectedItem) Then
            ' The step list comes from the selected type's EtapesITK; when the type is cleared,
            ' the previous step list stays in place.
            Me.cboEtape.ItemsSource = CType(Me.cboType.SelectedItem, TypeITK).EtapesITK
        End If

        Call ChangerAffichageBoutonOk()

    End Sub

    Private Sub BtnOkClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        ' Reached only with all four selections, which ChargerListeEolia casts without checking
        ' for Nothing.
        Call ChargerListeEolia()

    End Sub

    Private Sub CboPaysSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboPays.SelectionChanged

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        ' Regions depend on the country, so they are reloaded before the OK button is
        ' re-evaluated.
        Call ChargerListeRegions()

        Call ChangerAffichageBoutonOk()

    End Sub

    Private Sub CboEtapeSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboEtape.SelectionChanged

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Call ChangerAffichageBoutonOk()

    End Sub

    Private Sub ChangerAffichageBoutonOk()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        ' Uses And rather than AndAlso, so all four checks run; OK is enabled only when region,
        ' country, type and step are each selected.
        If Not IsNothing(Me.cboRegion.SelectedItem) And Not IsNothing(Me.cboPays.SelectedItem) And Not IsNothing(Me.cboType.SelectedItem) And Not IsNothing(Me.cboEtape.SelectedItem) Then
            Me.btnOK.IsEnabled = True
        Else
            Me.btnOK.IsEnabled = False
        End If

    End Sub
#End Region


    Private Sub CboRegionSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboRegion.SelectionChanged

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        ' A region change does not reload the grid; the products are loaded only when OK is
        ' pressed.
        Call ChangerAffichageBoutonOk()

    End Sub

End Class
