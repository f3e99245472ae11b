' Drives a WPF page that creates or edits an EvreMex recipe and binds the page to the recipe held
' by an EvremexRecetteViewModel. The constructor fills the fixed drop-downs. One of the two Init
' overloads must run next, because it creates or opens the recipe and sets the DataContext, and
' nearly every other method reads ViewModel.RecetteEnCours. Changes to base, Mix 1 to 3, factory
' and packaging cascade through dependent lists, row visibility and the nutrient table, and each
' one ends in VerifierModifications, which shows or hides the Save button. Saving, closing and
' navigating away all pass through BtnFermerClick, which can prompt to save and then reloads the
' parent page's grid.
Imports LansaTro.Declarations
Imports System.Windows.Navigation

Public Class AjoutEvremex
    Inherits Page
    ''' <summary>
    ''' Created only by Init, so any handler that reaches it before Init has run finds Nothing.
    ''' </summary>
    Private ViewModel As EvremexRecetteViewModel
    ''' <summary>
    ''' Chooses between ViewModel.AjouterElement and ModifierElement when saving; it switches from
    ''' AJOUT to MODIFICATION after the first successful insert.
    ''' </summary>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Init stores its Page argument here, so that argument must be a Param_Eleveur for the
    ''' assignment to succeed.
    ''' </summary>
    Private parentPage As Param_Eleveur
    ''' <summary>
    ''' Declared WithEvents so that NavigationServiceNavigating is attached when AjoutEvremexLoaded
    ''' assigns it and detached when it is set back to Nothing.
    ''' </summary>
    Private WithEvents navigation As NavigationService

    Public Function OnBrowseBack() As System.Windows.Input.ExecutedRoutedEventHandler
        Return Nothing
    End Function


    ''' <summary>
    ''' Loads only lists that do not depend on the recipe; anything that needs ViewModel waits for
    ''' Init.
    ''' </summary>
    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)

        ' Initialisation des GUI
        ucBandeauButtons.InitValiderAjoutEvremex()
        ucBandeauButtons.MiseAJourAffichageBoutonAction()
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed

        ' Initialisation des listes déroulantes
        ChargerListePresentation()
        ChargerListeBase()
        ChargerListeConditionnement()
        ChargerUsine()
        ChargerReferenceBase()

        ' The mix images and the presentation row start hidden; the Mix and base selection
        ' handlers make them visible.
        imgMix1.Visibility = Visibility.Collapsed
        imgMix2.Visibility = Visibility.Collapsed
        imgMix3.Visibility = Visibility.Collapsed
        grdPresentation.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Add mode: builds a new recipe for this eleveur and atelier and makes it the DataContext
    ''' before any step that reads RecetteEnCours.
    ''' </summary>
    Public Sub Init(eleveur As Eleveur, atelier As Atelier, parent As Page)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Mouse.OverrideCursor = Cursors.Wait

        ' Initialisation du ViewModel
        Me.ViewModel = New EvremexRecetteViewModel(atelier.Code_atelier)

        Me.EcranEnCours = EtatEcran.AJOUT
        AfficherEcran(EcranEnCours)

        Me.parentPage = parent

        ' Création de la nouvelle recette
        Me.DataContext = Me.ViewModel.CreateNewRecette(eleveur, atelier)

        ' Must run after the DataContext is set, because ChargerVolume reads and may fill in the
        ' recipe's factory.
        ChargerVolume()

        txtNom.Focus()

        ' Sélection par défaut des listes déroulantes
        If Me.cboPresentation.Items.Count = 1 Then
            Me.ViewModel.RecetteEnCours.EvremexPresentationX = Me.cboPresentation.Items(0)
        End If
        If Me.cboConditionnemt.Items.Count = 1 Then
            Me.ViewModel.RecetteEnCours.EvremexConditionnementX = Me.cboConditionnemt.Items(0)
        End If

        ' Maj des listes dépendantes
        ChargerListeMix1()
        RafraichitListeNutriments()

        InitNbAnimaux()
    End Sub
    ''' <summary>
    ''' Edit mode: opens an existing recipe and rebuilds all three Mix lists from its saved choices,
    ''' so rows 2 and 3 can appear at once.
    ''' </summary>
    Public Sub Init(recette As EvremexRecette, parent As Page)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Mouse.OverrideCursor = Cursors.Wait

        ' Initialisation du ViewModel
        Me.ViewModel = New EvremexRecetteViewModel(recette.Code_atelier)

        Me.EcranEnCours = EtatEcran.MODIFICATION
        AfficherEcran(EcranEnCours)

        Me.parentPage = parent

        Me.DataContext = Me.ViewModel.OpenRecette(recette)

        ChargerVolume()

        txtNom.Focus()

        ' Maj des listes dépendantes
        ChargerListeMix1()
        ChargerListeMix2()
        ChargerListeMix3()
        ' Uses the ViewModel's stored nutrients rather than RafraichitListeNutriments, so opening
        ' the recipe does not reset the presentation list or touch the Save button.
        ChargerListeNutriments()

        InitNbAnimaux()
    End Sub

    ''' <summary>
    ''' The animal count can be typed only while the recipe's count is zero; otherwise it is shown
    ''' read-only. Whether txtNbAnimaux is visible is the flag that SauvegarderNbAnimaux and
    ''' ModificationApportee test.
    ''' </summary>
    Private Sub InitNbAnimaux()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Val(ViewModel.RecetteEnCours.NbAnimaux) = 0 Then
            txtNbAnimaux.Visibility = Visibility.Visible
            lblNbAnimaux.Visibility = Visibility.Collapsed
        Else
            txtNbAnimaux.Visibility = Visibility.Collapsed
            lblNbAnimaux.Visibility = Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Adds one grid column per base, and column i binds to Valeurs[i] of each reference row. With
    ''' three bases, the columns bind to Valeurs[0], Valeurs[1] and Valeurs[2], so each row's values
    ''' must follow the order of GetListeBase.
    ''' </summary>
    Private Sub ChargerReferenceBase()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim listeBase As List(Of EvremexBase) = EvremexRecetteViewModel.GetListeBase()
        For i = 0 To listeBase.Count - 1
            Dim column As New System.Windows.Controls.DataGridTextColumn
            column.Header = TraitementChaines.Traduire("Base ", False) & CType(listeBase(i), EvremexBase).Nom
            Dim binding As New Data.Binding("Valeurs[" & i & "]")
            column.Binding = binding
            column.Width = "100"
            dgBase.Columns.Add(column)
        Next

        dgBase.ItemsSource = EvremexBaseReferenceViewModel.GetListeElements()
    End Sub
    Private Sub ChargerUsine()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboUsine.ItemsSource = EvremexRecetteViewModel.GetListeUsine
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the volume choices as multiples of a step set by the factory, capped at 24. Factory
    ''' 1 gives step 2, which yields 2, 4 … 24 (12 items). Factory 2 gives step 3, which yields 3, 6
    ''' … 24 (8 items). Any other code keeps the default step of 2.
    ''' </summary>
    Private Sub ChargerVolume()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The current choice is read before Clear empties the list, so it can be selected again
        ' afterwards; Val turns an empty selection into 0.
        Dim codeEvremexVolume As Integer = Val(cboVolume.SelectedItem)
        cboVolume.Items.Clear()
        ' Récupération par défaut de l'usine
        If IsNothing(ViewModel.RecetteEnCours.EvremexUsineX) Then
            ' Chargement de l'usine automatique
            ViewModel.RecetteEnCours.EvremexUsineX = (From source In db.EvremexUsine
                     Where source.Code_evremex_usine = 1
                     Select source).SingleOrDefault()
        End If
        Dim multiplicateur As Integer = 2 ' 2kg par défaut
        Select Case ViewModel.RecetteEnCours.Code_evremex_usine
            Case 1 ' Usine de Chail
                multiplicateur = 2
            Case 2 ' Usine de Saint Genis
                multiplicateur = 3
        End Select
        For i = 1 To 12
            If i * multiplicateur <= 24 Then
                cboVolume.Items.Add(i * multiplicateur)
            End If
        Next
        ' A value of 0 means nothing was selected before, so nothing is restored. A value that is
        ' not a multiple of the new step, such as 4 under step 3, is not among the rebuilt items.
        If codeEvremexVolume <> 0 Then
            cboVolume.SelectedItem = codeEvremexVolume
        End If
    End Sub
    ''' <summary>
    ''' Stores the new state and sets the translated page title to match it.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        EcranEnCours = newEcran
        Select Case EcranEnCours
            Case EtatEcran.MODIFICATION
                txtbTitre.Text = TraitementChaines.Traduire("Modification EvreMex", False)
            Case EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Ajout EvreMex", False)
        End Select
    End Sub

    Private Sub ChargerListePresentation()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboPresentation.ItemsSource = EvremexRecetteViewModel.GetListePresentation
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    Private Sub ChargerListeBase()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboBase.ItemsSource = EvremexRecetteViewModel.GetListeBase
            ' Si aucune base n'est pas sélectionnée
            If IsNothing(cboBase.SelectedItem) Then
                grdPrix.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    Private Sub ChargerListeConditionnement()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboConditionnemt.ItemsSource = EvremexRecetteViewModel.GetListeConditionnement
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' The Mix 1 row appears only once a base is chosen, and the Mix 2 row only once Mix 1 is
    ''' filled. With no Mix 1, rows 2 and 3 are both collapsed.
    ''' </summary>
    Private Sub ChargerListeMix1()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboMix1.ItemsSource = ViewModel.GetListeMix1()
            If IsNothing(cboMix1.SelectedItem) Then
                grdMix2.Visibility = Windows.Visibility.Collapsed
                grdMix3.Visibility = Windows.Visibility.Collapsed
            Else
                grdMix2.Visibility = Windows.Visibility.Visible
            End If
            If IsNothing(cboBase.SelectedItem) Then
                grdMix1.Visibility = Windows.Visibility.Collapsed
            Else
                grdMix1.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Row 3 follows whether Mix 2 has a selection after the list is reloaded.
    ''' </summary>
    Private Sub ChargerListeMix2()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboMix2.ItemsSource = ViewModel.GetListeMix2()
            If IsNothing(cboMix2.SelectedItem) Then
                grdMix3.Visibility = Windows.Visibility.Collapsed
            Else
                grdMix3.Visibility = Windows.Visibility.Visible
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    Private Sub ChargerListeMix3()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim lstMix3 As List(Of EvremexMix) = ViewModel.GetListeMix3()
            cboMix3.ItemsSource = lstMix3

            ' Row 3 is shown only when a third additive is available and Mix 2 is filled.
            If lstMix3.Count = 0 OrElse IsNothing(cboMix2.SelectedItem) Then
                grdMix3.Visibility = Windows.Visibility.Collapsed
            Else
                grdMix3.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Besides the volume, only the Save button state needs updating.
    ''' </summary>
    Private Sub CboVolumeSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboVolume.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        VerifierModifications()
    End Sub
    ''' <summary>
    ''' The base row, presentation, Mix 1 and price rows are shown or hidden together. The nutrients
    ''' are then recalculated because they depend on the base.
    ''' </summary>
    Private Sub CboBaseSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboBase.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(cboBase.SelectedItem) Then
            grdBaseSelectionne.Visibility = Windows.Visibility.Collapsed
            grdPresentation.Visibility = Windows.Visibility.Collapsed
            grdMix1.Visibility = Windows.Visibility.Collapsed
            grdPrix.Visibility = Windows.Visibility.Collapsed
        Else
            grdBaseSelectionne.Visibility = Windows.Visibility.Visible
            grdMix1.Visibility = Windows.Visibility.Visible
            grdPrix.Visibility = Windows.Visibility.Visible
            grdPresentation.Visibility = Windows.Visibility.Visible
        End If
        RafraichitListeNutriments()
        VerifierModifications()
    End Sub
    ''' <summary>
    ''' After Mix 1 changes, the Mix 2 and Mix 3 lists are reloaded. ChargerListeMix2 and
    ''' ChargerListeMix3 then decide row 3's final visibility, overriding the value set just above.
    ''' </summary>
    Private Sub CboMix1SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboMix1.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(cboMix1.SelectedItem) Then
            grdMix2.Visibility = Windows.Visibility.Collapsed
            grdMix3.Visibility = Windows.Visibility.Collapsed
            imgMix1.Visibility = Windows.Visibility.Collapsed
        Else
            grdMix2.Visibility = Windows.Visibility.Visible
            If Not (IsNothing(cboMix2.SelectedItem)) Then
                grdMix3.Visibility = Windows.Visibility.Visible
            End If
            ChargerListeMix2()
            ChargerListeMix3()
            imgMix1.Visibility = Windows.Visibility.Visible
            Me.AfficheImageMix(imgMix1, cboMix1.SelectedItem)
        End If
        RafraichitListeNutriments()
        VerifierModifications()
    End Sub
    Private Sub CboMix2SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboMix2.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(cboMix2.SelectedItem) Then
            grdMix3.Visibility = Windows.Visibility.Collapsed
            imgMix2.Visibility = Windows.Visibility.Collapsed
        Else
            grdMix3.Visibility = Windows.Visibility.Visible
            imgMix2.Visibility = Windows.Visibility.Visible
            ChargerListeMix3()
            Me.AfficheImageMix(imgMix2, cboMix2.SelectedItem)
        End If
        RafraichitListeNutriments()
        VerifierModifications()
    End Sub

    ''' <summary>
    ''' Removing Mix 1 shifts the other additives up when Mix 2's choice also exists in the Mix 1
    ''' list. For example A, B, C becomes B, C, empty; otherwise all three are cleared. Each
    ''' assignment raises the matching SelectionChanged handler, which refreshes the dependent
    ''' lists, images and nutrients.
    ''' </summary>
    Private Sub BtnSupprimerMix1Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSupprimerMix1.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If cboMix1.Items.Contains(cboMix2.SelectedItem) Then
            cboMix1.SelectedItem = cboMix2.SelectedItem
            cboMix2.SelectedItem = cboMix3.SelectedItem
            cboMix3.SelectedItem = Nothing
        Else
            cboMix1.SelectedItem = Nothing
            cboMix2.SelectedItem = Nothing
            cboMix3.SelectedItem = Nothing
        End If
        VerifierModifications()
    End Sub

    ''' <summary>
    ''' Removing Mix 2 moves Mix 3 into its place and clears Mix 3.
    ''' </summary>
    Private Sub BtnSupprimerMix2Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSupprimerMix2.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        cboMix2.SelectedItem = cboMix3.SelectedItem
        cboMix3.SelectedItem = Nothing
        VerifierModifications()
    End Sub

    Private Sub BtnSupprimerMix3Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSupprimerMix3.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        cboMix3.SelectedItem = Nothing
        VerifierModifications()
    End Sub
    ''' <summary>
    ''' Recalculates the nutrients from the current selections and hides the group when the list is
    ''' Nothing or empty. It then reloads the presentation choices, because they depend on the same
    ''' selections, and preselects the only choice when there is one.
    ''' </summary>
    Private Sub RafraichitListeNutriments()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Rafraichit la liste des nutriments
        Dim lstNutriment As List(Of EvremexRecetteNutriment) = ViewModel.GetListeNutriments
        dgNutriments.ItemsSource = lstNutriment
        ' Cache le groupbox si rien à afficher
        If IsNothing(lstNutriment) OrElse lstNutriment.Count = 0 Then
            grpNutriments.Visibility = Windows.Visibility.Collapsed
        Else
            grpNutriments.Visibility = Windows.Visibility.Visible
        End If

        ' Init presentation
        cboPresentation.ItemsSource = ViewModel.GetPresentation()
        If Me.cboPresentation.Items.Count = 1 Then
            Me.cboPresentation.SelectedItem = Me.cboPresentation.Items(0)
        End If

        VerifierModifications()
    End Sub

    ''' <summary>
    ''' Edit-mode loader that takes the nutrients from ViewModel.ChargerListeNutriments and applies
    ''' the same empty or Nothing rule to the group's visibility.
    ''' </summary>
    Private Sub ChargerListeNutriments()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Rafraichit la liste des nutriments
        Dim lstNutriment As List(Of EvremexRecetteNutriment) = ViewModel.ChargerListeNutriments()
        dgNutriments.ItemsSource = lstNutriment
        ' Cache le groupbox si rien à afficher
        If IsNothing(lstNutriment) OrElse lstNutriment.Count = 0 Then
            grpNutriments.Visibility = Windows.Visibility.Collapsed
        Else
            grpNutriments.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    Private Sub CboMix3SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboMix3.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Nutrients and the Save button are refreshed before the early return, so clearing Mix 3
        ' still updates them.
        RafraichitListeNutriments()
        VerifierModifications()
        If IsNothing(cboMix3.SelectedItem) Then
            imgMix3.Visibility = Windows.Visibility.Collapsed
            Return
        End If
        imgMix3.Visibility = Windows.Visibility.Visible
        Me.AfficheImageMix(imgMix3, cboMix3.SelectedItem)
    End Sub
    ''' <summary>
    ''' The image path is the fixed Images/Evremex folder followed by the name that
    ''' EvremexMixViewModel returns for this mix.
    ''' </summary>
    Private Sub AfficheImageMix(image As Image, mix As EvremexMix)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim nom As String = EvremexMixViewModel.RenvoieNomImage(mix)
        image.Source = LoadImageFromFile("/Images/Evremex/" & nom)
    End Sub

    ''' <summary>
    ''' After a successful save, BtnFermerClick receives ucBandeauButtons as sender rather than
    ''' btnFermer. It therefore reloads the parent grid but leaves the window open, now in
    ''' MODIFICATION mode.
    ''' </summary>
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the user cancels or the save fails, which NavigationServiceNavigating
    ''' turns into a cancelled navigation. With unsaved changes, Yes saves first, No continues
    ''' without saving and Cancel stops.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Select Case EcranEnCours
            Case EtatEcran.AJOUT, EtatEcran.MODIFICATION
                If ModificationApportee() Then
                    Select Case MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                        Case MessageBoxResult.Yes
                            If Not EnregistrerModifications() Then
                                Return False
                            End If
                        Case MessageBoxResult.Cancel
                            Return False
                    End Select
                End If

                ' The parent grid is reloaded on every path that gets past the prompt, so the list
                ' there reflects any save made here.
                parentPage.ChargerGridAtelier()
                ' Only a sender equal to btnFermer closes the host. Me.Parent must then be a
                ' Window, because this page is closed through that cast.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    Dim wnd As Window = Me.Parent
                    wnd.Close()
                    Return True
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Returns False only when the ViewModel rejects the add or the update. The animal count is
    ''' saved afterwards, and because that save catches and logs its own errors, it never changes
    ''' the result.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Select Case Me.EcranEnCours
            Case EtatEcran.MODIFICATION
                ' Modification
                If Me.ViewModel.ModifierElement() Then
                    ' Désactivation du bouton enregistrer
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
            ' Switching to MODIFICATION after the insert means a second save updates this recipe
            ' instead of inserting it again.
            Case EtatEcran.AJOUT
                ' Ajout de l'élément
                If Me.ViewModel.AjouterElement() Then
                    ' Passage en mode modification
                    EcranEnCours = EtatEcran.MODIFICATION
                    ' Suppression du bouton Enregistrer
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        SauvegarderNbAnimaux()

        Return True
    End Function
    ''' <summary>
    ''' Writes the animal count only when it was editable, meaning the count was zero at load, and
    ''' the user entered a non-zero value. The value is stored as parameter 1 of
    ''' ParametreAtelierElevage for this atelier, eleveur, technician and region.
    ''' </summary>
    Private Sub SauvegarderNbAnimaux()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If txtNbAnimaux.Visibility <> Windows.Visibility.Visible Then
            Exit Sub
        End If
        If ViewModel.RecetteEnCours.NbAnimaux = 0 Then
            Exit Sub
        End If
        Try
            ' SingleOrDefault throws if more than one row matches; that error is caught and logged
            ' below, and the count is left unsaved.
            Dim parametreAtelier As ParametreAtelierElevage = (From source In db.ParametreAtelierElevage
                 Where source.Code_atelier = ViewModel.RecetteEnCours.Code_atelier AndAlso
                 source.Code_eleveur = ViewModel.RecetteEnCours.Code_eleveur AndAlso
                 source.Code_user = CODE_TECHNICIEN_BASE AndAlso
                 source.Code_region_user = CODE_REGION_BASE AndAlso
                 source.Code_parametre = 1
                 Select source).SingleOrDefault()
            ' An existing row is updated and marked Statut 2; a missing one is created with Statut
            ' 1 and queued for insert.
            If Not IsNothing(parametreAtelier) Then
                parametreAtelier.Valeur = ViewModel.RecetteEnCours.NbAnimaux
                parametreAtelier.Statut = 2
            Else
                parametreAtelier = New ParametreAtelierElevage
                parametreAtelier.Code_atelier = ViewModel.RecetteEnCours.Code_atelier
                parametreAtelier.Code_eleveur = ViewModel.RecetteEnCours.Code_eleveur
                parametreAtelier.Code_user = CODE_TECHNICIEN_BASE
                parametreAtelier.Code_region_user = CODE_REGION_BASE
                parametreAtelier.Code_parametre = 1
                parametreAtelier.Valeur = ViewModel.RecetteEnCours.NbAnimaux
                parametreAtelier.Statut = 1
                db.ParametreAtelierElevage.InsertOnSubmit(parametreAtelier)
            End If

            db.SubmitChanges()

            ' Switching to the read-only label stops the count from being saved again and from
            ' counting as a pending change.
            txtNbAnimaux.Visibility = Windows.Visibility.Collapsed
            lblNbAnimaux.Visibility = Windows.Visibility.Visible
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' A count typed but not yet saved counts as a change even when the ViewModel reports none.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If txtNbAnimaux.Visibility = Windows.Visibility.Visible AndAlso ViewModel.RecetteEnCours.NbAnimaux <> 0 Then
            Return True
        End If
        Return ViewModel.ModificationApportee()
    End Function

    ''' <summary>
    ''' Runs the same close logic before the page is navigated away. Clearing the field detaches
    ''' this handler, so later navigation does not prompt again.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub

    Private Sub VerifierModifications()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If ModificationApportee() Then
            'Activation du bouton enregistrer
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            'Désactivation du bouton enregistrer
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' The navigation handler is attached only here, when the page has loaded and its
    ''' NavigationService is read.
    ''' </summary>
    Private Sub AjoutEvremexLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        navigation = Me.NavigationService
    End Sub

    ''' <summary>
    ''' Packaging and presentation changes only affect the Save button.
    ''' </summary>
    Private Sub CboConditionnemtSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboConditionnemt.SelectionChanged, cboPresentation.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        VerifierModifications()
    End Sub
    ''' <summary>
    ''' The volume steps depend on the factory, so they are rebuilt before the Save button state is
    ''' checked.
    ''' </summary>
    Private Sub CboUsineSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUsine.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ChargerVolume()
        VerifierModifications()
    End Sub
    ''' <summary>
    ''' Printing is refused when ViewModel.Valider fails; otherwise the current recipe goes to
    ''' ImpressionEvremex with an empty file name and True.
    ''' </summary>
    Private Sub BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Not ViewModel.Valider() Then
            Exit Sub
        End If
        Dim imprime = New ImpressionEvremex
        imprime.SetEvremexRecette(ViewModel.RecetteEnCours)
        imprime.Imprimer("", True)
    End Sub
    ''' <summary>
    ''' Saves the validated recipe as a PDF at the path the user picks. The desktop folder is used
    ''' as the starting folder only when REP_BUREAU is set.
    ''' </summary>
    Private Sub BtnSauvegarderSousClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnPdfClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' On vérifie que la recette est valide
        If Not ViewModel.Valider() Then
            Exit Sub
        End If
        Dim fileName As String
        Dim fileDir As String

        Dim fichier As New Microsoft.Win32.SaveFileDialog
        fichier.Filter = "Fichiers PDF (*.pdf)|*.pdf"
        fichier.FilterIndex = 0
        fichier.Title = TraitementChaines.Traduire("Enregistrer le fichier EvreMex", False)
        fichier.RestoreDirectory = True
        If REP_BUREAU <> "" Then
            fichier.InitialDirectory = System.IO.Path.GetFullPath(REP_BUREAU)
        End If

        If fichier.ShowDialog Then
            If fichier.CheckPathExists Then
                fileName = fichier.SafeFileName
                ' The folder is the full path minus the file name and its separator. For example,
                ' C:\Docs\r.pdf has length 13 and r.pdf has length 5, so Left keeps 13 − 5 − 1 = 7
                ' characters, giving C:\Docs.
                fileDir = Left(fichier.FileName, fichier.FileName.Length - fichier.SafeFileName.Length - 1)
                Try
                    Dim imprime = New ImpressionEvremex
                    imprime.SetEvremexRecette(ViewModel.RecetteEnCours)
                    imprime.Imprimer(fichier.FileName, False)
                    MsgBox(fileName & " : " & TraitementChaines.Traduire("Fichier copié dans ", False) & fileDir & " !")
                Catch ex As Exception
                    Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Produces the file through the same printer with an empty name and False, then hands the file
    ''' name it reports to the email panel.
    ''' </summary>
    Private Sub BtnEmailClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEmailClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' On vérifie que la recette est valide
        If Not ViewModel.Valider() Then
            Exit Sub
        End If

        ' On imprime le fichier PDF
        Dim imprime = New ImpressionEvremex
        imprime.SetEvremexRecette(ViewModel.RecetteEnCours)
        imprime.Imprimer("", False)
        Dim printedFile As String = imprime.GetNomFichier

        ' Initialisation de l'envoi de mail
        optEnvoieEmail.Init(printedFile)
        ' The overlay is shown while the email panel is open; its Valider and Fermer events both
        ' hide it again.
        UnenabledBorder.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub optEnvoieProduit_Valider(sender As Object, e As EventArgs) Handles optEnvoieEmail.Valider
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub
    Private Sub OptEnvoieProduitFermer(sender As Object, e As EventArgs) Handles optEnvoieEmail.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Shared by the animal count and the comment boxes, since either edit can change the Save
    ''' button state.
    ''' </summary>
    Private Sub TxtNbAnimauxTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNbAnimaux.TextChanged, txtCommentaire.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        VerifierModifications()
    End Sub
    ''' <summary>
    ''' Only keys whose Key value falls in 34 to 43 or 74 to 83 reach the text box. Any other key is
    ''' marked Handled, so the text box does not receive it.
    ''' </summary>
    Private Sub TxtVolumeKeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtNbAnimaux.KeyDown
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If (e.Key >= 34 And e.Key <= 43) Or (e.Key >= 74 And e.Key <= 83) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub
End Class
