' Drives a two-screen editor for one ITK record, built from a parameter screen and a results
' screen. The parameter screen holds two Eolia product lists, three lactation rations (début,
' milieu, fin) and one transition row per product in stpITKChevre. The results screen holds three
' quantity grids, two efficacy controls and two comments. Init loads or clones the ITK through
' ViewModel, fills the controls and, when saved results and matching transitions exist, opens on
' the results screen. The controle* fields snapshot the controls after each load or save, so
' ModificationApportee and BtnSuivantClick can tell what changed. Saving goes through the
' ucSasieNom dialog, and closing the window goes through BtnAbandonneClick.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Itineraires
    Partial Public Class ChevreLaitiere

#Region "Constantes"

        ''' <summary>
        ''' Production codes that filter each lactation ration combo (début, milieu, fin).
        ''' ChargeRationsEnregistrees maps saved ration numbers 1, 2 and 3 onto these same three
        ''' codes.
        ''' </summary>
        Private Const CODE_CL_DEBUT As Integer = 6
        Private Const CODE_CL_MILIEU As Integer = 7
        Private Const CODE_CL_FIN As Integer = 8
        Private Const CODE_ATELIER_CL As Integer = 5
        Private Const CODE_TYPE_ITK_CL As Integer = 1
        ''' <summary>
        ''' Step codes passed to the comment and efficacy calls. They share the values 1 and 2 with
        ''' the NO_BLOC constants but are always passed as separate arguments.
        ''' </summary>
        Private Const CODE_ETAPE_CL_MB As Integer = 1
        Private Const CODE_ETAPE_CL_LACTATION As Integer = 2
        ''' <summary>
        ''' Block numbers that tell the MB lists and controls apart from the lactation ones.
        ''' AjouterProduitsEolia pairs them by position with its lists, MB first.
        ''' </summary>
        Private Const NO_BLOC_MB As Integer = 1
        Private Const NO_BLOC_LACTATION As Integer = 2
        ''' <summary>
        ''' Grid numbers for the three result tables. UCListeProduitsValider compares
        ''' ucListeProduits.NoTableau against the literals 1, 2 and 3, which match these values.
        ''' </summary>
        Private Const NO_TABLEAU_MB_PREPARATION As Integer = 1
        Private Const NO_TABLEAU_MB_PIC As Integer = 2
        Private Const NO_TABLEAU_LACTATION As Integer = 3

#End Region

#Region "Declaration des variables"

        ''' <summary>
        ''' Screen currently shown. It decides which lists AjouterProduitsEolia saves, which save
        ''' UCSasieNomValider runs, and how UCListeProduitsValider uses the chosen item.
        ''' </summary>
        Dim EcranEnCours As EtatEcran
        ''' <summary>
        ''' Creation, Clone or Modification. Every save sets it to Modification, so any later save
        ''' in the same session replaces the rows instead of adding new ones.
        ''' </summary>
        Public ITKState As State
        ''' <summary>
        ''' Set by Init from an Object argument. BtnAbandonneClick calls ChargerListeITK on it
        ''' before the page closes.
        ''' </summary>
        Public ParentPage As Param_Eleveur
        ' ----- Contrôle Résultats -----
        Dim controleLactation As New List(Of TableauRation)
        Dim controlePreparation As New List(Of TableauRation)
        Dim controleMBauPic As New List(Of TableauRation)
        ''' <summary>
        ''' Snapshots of the two Eolia parameter lists. BtnSuivantClick re-initialises an efficacy
        ''' control only when its list differs from its snapshot.
        ''' </summary>
        Dim controleParamLactEolia As New List(Of ProduitEolia)
        Dim controleParamMBEolia As New List(Of ProduitEolia)
        ''' <summary>
        ''' Declared without a type. They snapshot the DataContext of the two efficacy controls.
        ''' </summary>
        Dim controleLactEolia
        Dim controleMBEolia
        ''' <summary>
        ''' ModificationApportee calls Equals on these, so they must be set first.
        ''' RemplirControleResultats at the end of Init sets them.
        ''' </summary>
        Dim controleLactCommentaire As String
        Dim controleMBCommentaire As String
        ''' <summary>
        ''' Snapshot of the three selected rations in début, milieu, fin order. While it is Nothing,
        ''' BtnSuivantClick always rebuilds the lactation grid.
        ''' </summary>
        Dim controleRationsLactation As List(Of Calcul)
        ''' <summary>
        ''' The début ration last seen by its SelectionChanged handler.
        ''' </summary>
        Dim controleRation As Calcul
        ' ----- Contrôle Transition -----
        Dim controleTransition As List(Of TransitionITK)
        Dim listeTransitionITK As List(Of TransitionITK)
        '  ----- La fenêtre -----
        WithEvents win As Windows.Window

        ''' <summary>
        ''' Set to True once BtnAbandonneClick closes the window itself, so the Closing event that
        ''' follows does not prompt a second time.
        ''' </summary>
        Dim AbandonnerRoadBook As Boolean = False

#End Region

        ''' <summary>
        ''' Holds ITKEnCours, the record every load and save works on.
        ''' </summary>
        Dim ViewModel As New ChevreLaitiereViewModel

        Public Sub New()

            ' Cet appel est requis par le concepteur.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            TraduireForm(Me)

            ' The three overlay dialogs are centred and start collapsed. UnenabledBorder is the
            ' mask shown behind them.
            ucBandeauButtons.InitITK()
            LayoutRootResultats.Visibility = Windows.Visibility.Collapsed
            LayoutRootParametrage.Visibility = Windows.Visibility.Visible
            ucListeProduits.VerticalAlignment = VerticalAlignment.Center
            ucListeProduits.HorizontalAlignment = HorizontalAlignment.Center
            ucChoixProduitEolia.VerticalAlignment = VerticalAlignment.Center
            ucChoixProduitEolia.HorizontalAlignment = HorizontalAlignment.Center
            ucSasieNom.HorizontalAlignment = HorizontalAlignment.Center
            ucSasieNom.VerticalAlignment = VerticalAlignment.Center
            ucListeProduits.Visibility = Windows.Visibility.Collapsed
            ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
            ucSasieNom.Visibility = Windows.Visibility.Collapsed
            UnenabledBorder.Visibility = Windows.Visibility.Collapsed
            ' Also records the screen in EcranEnCours and refreshes the button band.
            AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)

        End Sub

#Region "Init"

        ''' <summary>
        ''' The order of steps matters here. The ITK must be opened or cloned before anything reads
        ''' ITKEnCours, and the combos must be filled before ChargeRationsEnregistrees selects in
        ''' them. Selecting the début ration fires its SelectionChanged handler, which builds
        ''' transition rows from that ration. ChargerTransitionsITK then replaces those rows with
        ''' the saved transitions when the product sets match. Init is also re-run with State.Clone
        ''' when the user picks an ITK to copy.
        ''' </summary>
        Public Sub Init(newITK As ITK, newState As State, pageEleveur As Object)

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ChargerAffichageSociete()

            ITKState = newState
            ParentPage = pageEleveur

            ' A clone starts from a copy of newITK; Creation and Modification open newITK itself.
            If ITKState <> State.Clone Then
                ViewModel.OpenITK(newITK)
            Else
                ViewModel.CloneITK(newITK)
            End If

            ' Runs before the rations are loaded. CbRationLactationDebutSelectionChanged calls it
            ' again, which collapses the label once a début ration is chosen.
            ChargerLabelAvertissement()

            ' A new ITK gets default Eolia lists, while an existing or cloned ITK gets its saved
            ' ones.
            If ITKState = State.Creation Then
                InitialiserListesEolia()
            Else
                ChargerListesEolia()
            End If
            InitialiserListeRationLactation()

            If ITKState <> State.Creation Then
                ChargeRationsEnregistrees()

                ' The results screen opens only when the saved transitions match the début
                ' ration's products and the ITK already has saved results.
                If ChargerTransitionsITK() Then
                    If ViewModel.EstResultatsSauvegardes Then

                        ' Both efficacy controls are loaded from the saved rows for their block
                        ' and step.
                        optMBEfficaciteRes.Load(ViewModel.ITKEnCours.Code_itk, NO_BLOC_MB, CODE_ETAPE_CL_MB, ViewModel.ITKEnCours)
                        optLactEfficaciteRes.Load(ViewModel.ITKEnCours.Code_itk, NO_BLOC_LACTATION, CODE_ETAPE_CL_LACTATION, ViewModel.ITKEnCours)

                        ChargeCommentaires()
                        ChargeTableaux()
                        ChargeNomEleveur()
                        RemplirControleResultats()
                        AfficherEcran(EtatEcran.ECRAN_RESULTATS)
                    End If
                End If
            End If

            ' Snapshots are taken last so that they reflect the fully loaded state. On the results
            ' path RemplirControleResultats has already run once, and running it again is
            ' harmless.
            RemplirControleParametrage()
            RemplirControleResultats()
        End Sub

        ''' <summary>
        ''' Only the text or the visibility is set here, and the label is only ever collapsed.
        ''' </summary>
        Private Sub ChargerLabelAvertissement()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If IsNothing(cbRationLactationDebut.SelectedItem) Then
                lblAvertissement.Text = Traduire("Choisissez en 1er la ration début lactation dans l'encart "" Lactation "" ci-dessous")
            Else
                lblAvertissement.Visibility = Windows.Visibility.Collapsed
            End If

        End Sub

        Private Sub ChargeNomEleveur()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            lblNom.Text = ViewModel.ITKEnCours.EleveurX.Nom
        End Sub

        ''' <summary>
        ''' Saves only what the parameter screen edits: ITK, rations, Eolia lists and transitions,
        ''' without comments or grid quantities. A new or cloned ITK is added. An existing one is
        ''' modified, and each Modifier* deletes its rows before adding them again. Afterwards the
        ''' snapshots are refreshed so that closing does not report these changes as unsaved.
        ''' </summary>
        Private Sub EnregistrerParametrage()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If ITKState <> State.Modification Then
                ViewModel.AjouterITK()
                AjouterCalculITK()
                AjouterProduitsEolia()
                AjouterTransitionITK()
            Else
                ViewModel.ModifierITK()
                ModifierCalculITK()
                ModifierProduitsEolia()
                ModifierTransitionITK()
            End If

            ITKState = State.Modification

            RemplirControleParametrage()
            RemplirControleResultats()

        End Sub

        ''' <summary>
        ''' Same pattern as EnregistrerParametrage, plus the comments and the three quantity grids.
        ''' The ITK itself is always written before the rows that belong to it.
        ''' </summary>
        Private Sub EnregistrerResultats()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If ITKState <> State.Modification Then
                ViewModel.AjouterITK()
                AjouterCommentaires()
                AjouterCalculITK()
                AjouterProduitsEolia()
                AjouterTransitionITK()
                AjouterQuantiteProduitsITK()
            Else
                ViewModel.ModifierITK()
                ModifierCommentaires()
                ModifierCalculITK()
                ModifierProduitsEolia()
                ModifierTransitionITK()
                ModifierQuantiteProduitsITK()
            End If

            ITKState = State.Modification

            RemplirControleParametrage()
            RemplirControleResultats()

        End Sub

        ''' <summary>
        ''' One default list per block. On failure the error is shown and the lists keep their
        ''' previous sources.
        ''' </summary>
        Private Sub InitialiserListesEolia()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            Try

                lvEoliaMB.ItemsSource = ViewModel.InitialiserListesEolia(NO_BLOC_MB)
                lvEoliaLactation.ItemsSource = ViewModel.InitialiserListesEolia(NO_BLOC_LACTATION)

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub

        Private Sub ChargerListesEolia()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Try

                lvEoliaMB.ItemsSource = ViewModel.ChargerListesEolia(NO_BLOC_MB)
                lvEoliaLactation.ItemsSource = ViewModel.ChargerListesEolia(NO_BLOC_LACTATION)

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub


        ''' <summary>
        ''' Each combo lists only the rations of one production code, passed as a one-item list.
        ''' </summary>
        Private Sub InitialiserListeRationLactation()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Try
                cbRationLactationDebut.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_CL_DEBUT}))
                cbRationLactationMilieu.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_CL_MILIEU}))
                cbRationLactationFin.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_CL_FIN}))
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' For ration numbers 1 to 3, matching the début, milieu and fin combos in that order, it
        ''' fetches this ITK's CalculITK row for the base technician and region and takes its
        ''' Calcul. No row leaves the combo untouched. More than one row makes SingleOrDefault
        ''' throw, which is reported, and the loop still moves on because the counter is incremented
        ''' outside the Try. A ration missing from the combo's filtered list is copied, appended and
        ''' selected.
        ''' </summary>
        Private Sub ChargeRationsEnregistrees()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Dim noRation = 1
            For Each cb In {cbRationLactationDebut, cbRationLactationMilieu, cbRationLactationFin}

                Try
                    Dim rationLact = Db.CalculITK.Where(Function(calITK) _
                                calITK.Code_ITK = ViewModel.ITKEnCours.Code_itk And
                                calITK.Code_user = CODE_TECHNICIEN_BASE And
                                calITK.Code_region_user = CODE_REGION_BASE And
                                calITK.No_ration = noRation) _
                          .Select(Of Calcul)(Function(calITK) calITK.CalculX) _
                          .SingleOrDefault

                    If Not IsNothing(rationLact) Then
                        Dim trouvee = False
                        ' Every item is scanned, so if two items share Code_calcul the later one
                        ' ends up selected.
                        For Each item In cb.ItemsSource
                            If item.Code_calcul = rationLact.Code_calcul Then
                                trouvee = True
                                cb.SelectedItem = item
                            End If
                        Next
                        ' The ration is not in the filtered list, for example because it has
                        ' another production code or is archived. A copy is added so that the star
                        ' prefix changes nouveauCalcul, not the loaded rationLact.
                        If Not trouvee Then
                            Dim nouveauCalcul As New Calcul
                            nouveauCalcul.CopyFrom(rationLact)
                            Dim code_production As Integer
                            Select Case noRation
                                Case 1
                                    code_production = CODE_CL_DEBUT
                                Case 2
                                    code_production = CODE_CL_MILIEU
                                Case 3
                                    code_production = CODE_CL_FIN
                                ' noRation only runs from 1 to 3 here. Code 0 would make any
                                ' ration get a star.
                                Case Else
                                    code_production = 0
                            End Select
                            ' Example: ration 2, in the milieu slot, saved with Code_production 6
                            ' does not match the expected 7. It is shown as "*" followed by its
                            ' name.
                            If nouveauCalcul.Code_production <> code_production OrElse nouveauCalcul.Archive Then
                                nouveauCalcul.Nom = "*" & nouveauCalcul.Nom
                            End If

                            ' A Nothing source, as left by a failed InitialiserListeRation, starts
                            ' a new list. The list is assigned again because a List(Of T) does not
                            ' notify the combo of additions.
                            Dim ItemsSource As List(Of Calcul) = CType(cb.ItemsSource, List(Of Calcul))
                            If IsNothing(ItemsSource) Then ItemsSource = New List(Of Calcul)
                            ItemsSource.Add(nouveauCalcul)
                            cb.ItemsSource = ItemsSource
                            ' For the début combo this fires SelectionChanged, which rebuilds
                            ' stpITKChevre from the ration.
                            cb.SelectedItem = nouveauCalcul
                        End If
                    End If
                Catch ex As Exception
                    ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                End Try

                noRation += 1
            Next

        End Sub

        Private Sub ChargeCommentaires()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Try
                txtMBCommentaire.Text = ViewModel.ChargeCommentaires(CODE_ETAPE_CL_MB)
                txtLactCommentaire.Text = ViewModel.ChargeCommentaires(CODE_ETAPE_CL_LACTATION)
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' Returns True only when a début ration is selected and the product codes of the saved
        ''' transitions equal the product codes in that ration's QuantiteCalcul rows. Both lists are
        ''' sorted by product code before EstListesEgales compares them. Example: saved transitions
        ''' for products 3 and 7 against ration rows 3 and 7 rebuild the rows from the saved
        ''' transitions. Ration rows 3, 7 and 9 return False and keep the rows built fresh from the
        ''' ration.
        ''' </summary>
        Private Function ChargerTransitionsITK() As Boolean

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If IsNothing(cbRationLactationDebut.SelectedItem) Then
                Return False
            Else

                ' SelectedItem is accessed late-bound, so this relies on the item having a
                ' code_calcul member.
                Dim rationLactationDebut = CType(cbRationLactationDebut.SelectedItem.code_calcul, Integer)

                Dim transitionsITK = (From tranITK
                                            In Db.TransitionITK
                                            Where tranITK.Code_ITK = ViewModel.ITKEnCours.Code_itk _
                                            And tranITK.Code_user = CODE_TECHNICIEN_BASE _
                                            And tranITK.Code_region_user = CODE_REGION_BASE _
                                            Select tranITK).ToList()

                Dim listeCodesProduits = (From element In transitionsITK
                                              Select element.Code_produit
                                              Order By Code_produit).ToList()

                Dim listeTransitionITKDebutRation = (From source In Db.QuantiteCalcul
                                       Where source.Code_user = CODE_TECHNICIEN_BASE And
                                       source.Code_region_user = CODE_REGION_BASE And
                                       source.Code_calcul = rationLactationDebut
                                       Select source
                                       Order By source.Code_produit).ToList


                Dim rationLoad = (From source In listeTransitionITKDebutRation
                                          Select source.Code_produit).ToList()

                If EstListesEgales(rationLoad, listeCodesProduits) Then

                    If Not IsNothing(cbRationLactationDebut.SelectedItem) Then
                        rationLactationDebut = CType(cbRationLactationDebut.SelectedItem.code_calcul, Integer)

                        ' With no saved transitions and an empty ration, the lists are equal, the
                        ' rows are left as they are, and the result is still True.
                        If transitionsITK.Count > 0 Then
                            'Refaire la composition de l’itk au démarrage en chargeant la table Transition ITK
                            stpITKChevre.Children.Clear()

                            For Each item In transitionsITK

                                ' Each row is loaded from its saved transition together with the
                                ' début ration code. The row's Tag holds the product name.
                                Dim ItemITK As New ITKChevreLaitiere
                                ItemITK.Load(item, rationLactationDebut)
                                ItemITK.Height = 30
                                ItemITK.Width = 927
                                ItemITK.Tag = item.ProduitX.Nom
                                ItemITK.Visibility = Windows.Visibility.Visible
                                stpITKChevre.Children.Add(ItemITK)
                            Next
                        End If
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If

            ' Reached when the product sets differ.
            Return False

        End Function

        ''' <summary>
        ''' The third argument is CODE_CL_DEBUT for both MB grids but NO_TABLEAU_LACTATION for the
        ''' lactation grid. AjouterQuantiteProduitsITK saves with the same pairs, so loading and
        ''' saving use matching keys.
        ''' </summary>
        Private Sub ChargeTableaux()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Try
                dgPreparation.ItemsSource = ViewModel.ChargeTableaux(NO_BLOC_MB, NO_TABLEAU_MB_PREPARATION, CODE_CL_DEBUT)
                dgMBauPic.ItemsSource = ViewModel.ChargeTableaux(NO_BLOC_MB, NO_TABLEAU_MB_PIC, CODE_CL_DEBUT)
                dgLactation.ItemsSource = ViewModel.ChargeTableaux(NO_BLOC_LACTATION, NO_TABLEAU_LACTATION, NO_TABLEAU_LACTATION)
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' Milieu and fin may be unselected, in which case Nothing is passed for them.
        ''' </summary>
        Private Sub RemplirTableauLactation()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Try
                dgLactation.ItemsSource = ViewModel.RemplirTableauLactation(CType(cbRationLactationDebut.SelectedItem, Calcul), CType(cbRationLactationMilieu.SelectedItem, Calcul), CType(cbRationLactationFin.SelectedItem, Calcul))

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' The ViewModel fills the two new lists from the current transition rows and the début
        ''' ration. Each grid then gets a new list, which replaces any rows edited by hand.
        ''' </summary>
        Private Sub RemplirTableauPreparation()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            Dim listePreparation As New List(Of TableauRation)
            Dim listeMBauPic As New List(Of TableauRation)

            Try

                ' Every child of stpITKChevre must be an ITKChevreLaitiere; any other child makes
                ' the cast throw, and the error is reported by the Catch.
                listeTransitionITK = (From element In stpITKChevre.Children.Cast(Of Object)
                                          Select CType(element, ITKChevreLaitiere)).
                                         Select(Function(element) element.GetItem()).ToList

                ViewModel.RemplirTableauPreparation(listeTransitionITK, CType(cbRationLactationDebut.SelectedItem, Calcul), listePreparation, listeMBauPic, stpITKChevre.Children)
                dgPreparation.ItemsSource = listePreparation
                dgMBauPic.ItemsSource = listeMBauPic

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' Snapshot of what the parameter screen edits. The transition snapshot uses
        ''' listeTransitionITK as it was last rebuilt, not the live rows.
        ''' </summary>
        Private Sub RemplirControleParametrage()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            '----- Etape 1 -----
            RemplirListeContorle(Of ProduitEolia)(lvEoliaMB.ItemsSource, controleParamMBEolia)
            RemplirListeContorle(Of ProduitEolia)(lvEoliaLactation.ItemsSource, controleParamLactEolia)
            '----- Etape 2 -----
            Dim listeRationLact As New List(Of Calcul)
            ' Unselected combos add Nothing, which keeps the début, milieu and fin positions
            ' fixed.
            listeRationLact.Add(cbRationLactationDebut.SelectedItem)
            listeRationLact.Add(cbRationLactationMilieu.SelectedItem)
            listeRationLact.Add(cbRationLactationFin.SelectedItem)
            RemplirListeContorle(listeRationLact, controleRationsLactation)
            '----- Etape 3 -----
            RemplirListeContorle(listeTransitionITK, controleTransition)

        End Sub

        ''' <summary>
        ''' Snapshot of what the results screen edits, comments included.
        ''' </summary>
        Private Sub RemplirControleResultats()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            '----- Etape 1 -----
            RemplirListeContorle(Of TableauRation)(dgLactation.ItemsSource, controleLactation)
            RemplirListeContorle(Of TableauRation)(dgPreparation.ItemsSource, controlePreparation)
            RemplirListeContorle(Of TableauRation)(dgMBauPic.ItemsSource, controleMBauPic)
            RemplirListeContorle(Of ProduitEoliaITK)(optLactEfficaciteRes.DataContext, controleLactEolia)
            RemplirListeContorle(Of ProduitEoliaITK)(optMBEfficaciteRes.DataContext, controleMBEolia)
            controleLactCommentaire = txtLactCommentaire.Text
            controleMBCommentaire = txtMBCommentaire.Text

        End Sub

#End Region

#Region "Ajouter"

        Private Sub AjouterCommentaires()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ViewModel.AjouterCommentaires(txtMBCommentaire.Text, CODE_ETAPE_CL_MB)
            ViewModel.AjouterCommentaires(txtLactCommentaire.Text, CODE_ETAPE_CL_LACTATION)

        End Sub

        ''' <summary>
        ''' On the parameter screen the two Eolia lists are saved. On the results screen the items
        ''' of the efficacy controls are saved instead. Either way the lists are paired by position
        ''' with NO_BLOC_MB and NO_BLOC_LACTATION.
        ''' </summary>
        Private Sub AjouterProduitsEolia()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then

                ViewModel.AjouterProduitsEoliaParametrage(New List(Of List(Of ProduitEolia))({lvEoliaMB.ItemsSource, lvEoliaLactation.ItemsSource}), New List(Of Integer)(New Integer() {NO_BLOC_MB, NO_BLOC_LACTATION}))
            Else

                ViewModel.AjouterProduitsEoliaResultats(New List(Of List(Of ProduitEoliaITK))({optMBEfficaciteRes.GetItems(), optLactEfficaciteRes.GetItems()}), New List(Of Integer)(New Integer() {NO_BLOC_MB, NO_BLOC_LACTATION}))
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds listeTransitionITK from the live rows, so the saved transitions are exactly
        ''' what is shown.
        ''' </summary>
        Private Sub AjouterTransitionITK()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            listeTransitionITK = (From element In stpITKChevre.Children.Cast(Of Object)
                                          Select CType(element, ITKChevreLaitiere)).
                                  Select(Function(element) element.GetItem()).ToList

            ViewModel.AjouterTransitionITK(listeTransitionITK)

        End Sub

        ''' <summary>
        ''' Rations are passed in début, milieu, fin order, the same order in which
        ''' ChargeRationsEnregistrees reads No_ration 1 to 3. Unselected slots are passed as
        ''' Nothing.
        ''' </summary>
        Private Sub AjouterCalculITK()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Dim listeRationLact As New List(Of Calcul)
            For Each ration In {cbRationLactationDebut.SelectedItem, cbRationLactationMilieu.SelectedItem, cbRationLactationFin.SelectedItem}
                listeRationLact.Add(CType(ration, Calcul))
            Next
            ViewModel.AjouterCalculITK(listeRationLact, 1)
        End Sub

        ''' <summary>
        ''' TryCast gives Nothing when a grid's source is not a List(Of TableauRation). The table
        ''' and key pairs match those used by ChargeTableaux.
        ''' </summary>
        Private Sub AjouterQuantiteProduitsITK()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Try
                ViewModel.AjouterQuantiteProduitsITK(TryCast(dgLactation.ItemsSource, List(Of TableauRation)), NO_TABLEAU_LACTATION, CODE_ETAPE_CL_LACTATION, NO_TABLEAU_LACTATION)
                ViewModel.AjouterQuantiteProduitsITK(TryCast(dgPreparation.ItemsSource, List(Of TableauRation)), NO_TABLEAU_MB_PREPARATION, CODE_ETAPE_CL_MB, CODE_CL_DEBUT)
                ViewModel.AjouterQuantiteProduitsITK(TryCast(dgMBauPic.ItemsSource, List(Of TableauRation)), NO_TABLEAU_MB_PIC, CODE_ETAPE_CL_MB, CODE_CL_DEBUT)

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

        End Sub

#End Region

#Region "Modifier"

        ''' <summary>
        ''' Each Modifier* deletes the ITK's existing rows of one kind and then re-adds them from
        ''' the controls, so a modification is a full replacement.
        ''' </summary>
        Private Sub ModifierCommentaires()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ITKViewModel.SupprimerCommentaires(ViewModel.ITKEnCours)
            AjouterCommentaires()

        End Sub

        Private Sub ModifierProduitsEolia()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ITKViewModel.SupprimerProduitsEolia(ViewModel.ITKEnCours)
            AjouterProduitsEolia()

        End Sub

        Private Sub ModifierTransitionITK()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ITKViewModel.SupprimerTransitionITK(ViewModel.ITKEnCours)
            AjouterTransitionITK()

        End Sub

        Private Sub ModifierCalculITK()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ITKViewModel.SupprimerCalculITK(ViewModel.ITKEnCours)
            AjouterCalculITK()

        End Sub
        Private Sub ModifierQuantiteProduitsITK()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ITKViewModel.SupprimerQuantiteProduitsITK(ViewModel.ITKEnCours)
            AjouterQuantiteProduitsITK()

        End Sub

#End Region

#Region "Methodes appelées"

        ''' <summary>
        ''' Appends an empty row with only the product code to the chosen grid. A new list is
        ''' assigned so the grid shows the row; an empty grid gets a one-row list. Any noTableau
        ''' other than the three grid numbers does nothing.
        ''' </summary>
        Public Sub AjouterProduit(noTableau As Integer, produit As Produit)

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Select Case noTableau

                Case NO_TABLEAU_MB_PREPARATION

                    Dim listeItems = dgPreparation.ItemsSource
                    Dim listeProduits As New List(Of TableauRation)

                    Dim nouvelleLigne As New TableauRation
                    nouvelleLigne.Code_produit = produit.Code_produit

                    If Not IsNothing(listeItems) Then
                        ' When the grid already has a list, the row is appended to a copy of that list.
                        listeProduits = CType(listeItems, List(Of TableauRation)).ToList()
                    End If
                    listeProduits.Add(nouvelleLigne)
                    dgPreparation.ItemsSource = listeProduits

                Case NO_TABLEAU_MB_PIC

                    Dim listeItems = dgMBauPic.ItemsSource
                    Dim listeProduits As New List(Of TableauRation)

                    Dim nouvelleLigne As New TableauRation
                    nouvelleLigne.Code_produit = produit.Code_produit

                    If Not IsNothing(listeItems) Then
                        listeProduits = CType(listeItems, List(Of TableauRation)).ToList()
                    End If
                    listeProduits.Add(nouvelleLigne)
                    dgMBauPic.ItemsSource = listeProduits

                Case NO_TABLEAU_LACTATION

                    Dim listeItems = dgLactation.ItemsSource
                    Dim listeProduits As New List(Of TableauRation)

                    Dim nouvelleLigne As New TableauRation With {.Code_produit = produit.Code_produit}
                    If Not IsNothing(listeItems) Then
                        listeProduits = CType(listeItems, List(Of TableauRation)).ToList()
                    End If
                    listeProduits.Add(nouvelleLigne)
                    dgLactation.ItemsSource = listeProduits

            End Select

        End Sub

        ''' <summary>
        ''' Compares each control with its snapshot and returns True on the first difference.
        ''' Rations are checked first, then the Eolia lists, the grids, the efficacy controls and
        ''' the comments. All of them being equal returns False.
        ''' </summary>
        Private Function ModificationApportee() As Boolean

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Dim listeLactCalcul As New List(Of Calcul)
            listeLactCalcul.Add(CType(cbRationLactationDebut.SelectedItem, Calcul))
            listeLactCalcul.Add(CType(cbRationLactationMilieu.SelectedItem, Calcul))
            listeLactCalcul.Add(CType(cbRationLactationFin.SelectedItem, Calcul))

            If Not EstControleEgal(listeLactCalcul, controleRationsLactation) Then
                Return True
            ElseIf Not EstControleEgal(Of ProduitEolia)(lvEoliaLactation.ItemsSource, controleParamLactEolia) Then
                Return True
            ElseIf Not EstControleEgal(Of ProduitEolia)(lvEoliaMB.ItemsSource, controleParamMBEolia) Then
                Return True
            ElseIf Not EstControleEgal(Of TableauRation)(dgLactation.ItemsSource, controleLactation) Then
                Return True
            ElseIf Not EstControleEgal(Of TableauRation)(dgMBauPic.ItemsSource, controleMBauPic) Then
                Return True
            ElseIf Not EstControleEgal(Of TableauRation)(dgPreparation.ItemsSource, controlePreparation) Then
                Return True
            ElseIf Not EstControleEgal(Of ProduitEoliaITK)(optLactEfficaciteRes.DataContext, controleLactEolia) Then
                Return True
            ElseIf Not EstControleEgal(Of ProduitEoliaITK)(optMBEfficaciteRes.DataContext, controleMBEolia) Then
                Return True
            ElseIf Not controleLactCommentaire.Equals(txtLactCommentaire.Text) Then
                Return True
            ElseIf Not controleMBCommentaire.Equals(txtMBCommentaire.Text) Then
                Return True
            Else
                Return False
            End If

        End Function

#End Region

#Region "Methodes d'appel des UC"

        ''' <summary>
        ''' Goes back to the parameter screen without saving and without taking a new snapshot.
        ''' </summary>
        Private Sub BtnPrecedentClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnPrecedentClick

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)

        End Sub
        Private Sub AfficherEcran(newEcran As EtatEcran)

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            EcranEnCours = newEcran

            Select Case EcranEnCours

                Case EtatEcran.ECRAN_PARAMETRAGE

                    LayoutRootParametrage.Visibility = Windows.Visibility.Visible
                    LayoutRootResultats.Visibility = Windows.Visibility.Collapsed

                Case EtatEcran.ECRAN_RESULTATS

                    LayoutRootParametrage.Visibility = Windows.Visibility.Collapsed
                    LayoutRootResultats.Visibility = Windows.Visibility.Visible

            End Select

            MiseAJourAffichageBoutonAction()

        End Sub

        Private Sub MiseAJourAffichageBoutonAction()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ' The arguments after EcranEnCours are passed unchanged.
            ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, -1, Location.MONDIAL)

        End Sub

        ''' <summary>
        ''' Delete clears the combo. For the début combo this fires SelectionChanged, which empties
        ''' stpITKChevre.
        ''' </summary>
        Private Sub CbxRationKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles cbRationLactationDebut.KeyUp, cbRationLactationMilieu.KeyUp, cbRationLactationFin.KeyUp

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If e.Key = Key.Delete Then
                CType(sender, ComboBox).SelectedItem = Nothing
            End If
        End Sub
#End Region

#Region "Methodes appelées par les UC"

#Region "UCSaisieNom"


        ''' <summary>
        ''' Closing the name dialog cancels the save.
        ''' </summary>
        Private Sub UCSasieNomFermer(sender As Object, e As EventArgs) Handles ucSasieNom.Fermer

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucSasieNom.Visibility = Windows.Visibility.Collapsed
            UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        End Sub

        ''' <summary>
        ''' The save runs only here, after the user has confirmed in ucSasieNom, and the screen
        ''' shown decides which save.
        ''' </summary>
        Private Sub UCSasieNomValider(sender As Object, e As EventArgs) Handles ucSasieNom.Valider

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            UnenabledBorder.Visibility = Windows.Visibility.Collapsed
            ucSasieNom.Visibility = Windows.Visibility.Collapsed
            If EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
                EnregistrerParametrage()
            Else
                EnregistrerResultats()
            End If
        End Sub

#End Region

#Region "UCListeProduit"


        ''' <summary>
        ''' Both layouts are enabled again because the list may have been opened from either screen.
        ''' </summary>
        Private Sub UCListeProduitsFermer(sender As Object, e As EventArgs) Handles ucListeProduits.Fermer

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucListeProduits.Visibility = Windows.Visibility.Collapsed

            LayoutRootParametrage.IsEnabled = True
            LayoutRootResultats.IsEnabled = True

        End Sub

        ''' <summary>
        ''' On the parameter screen the list returns an ITK to copy, and Init reloads the whole page
        ''' from it as a clone. On the results screen a row for the chosen product is appended to
        ''' grid 1, 2 or 3. Its quantities start at Nothing, with six for the MB grids and three for
        ''' lactation.
        ''' </summary>
        Private Sub UCListeProduitsValider(sender As Object, e As EventArgs) Handles ucListeProduits.Valider

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucListeProduits.Visibility = Windows.Visibility.Collapsed

            LayoutRootParametrage.IsEnabled = True

            Select Case EcranEnCours
                Case EtatEcran.ECRAN_PARAMETRAGE
                    Init(ucListeProduits.resultatITK, State.Clone, ParentPage)
                    'zone destypage du produit sélectionné (transition)
                Case Else
                    Select Case ucListeProduits.NoTableau
                        Case 1

                            Dim nouvelItem As New TableauRation
                            nouvelItem.Code_produit = ucListeProduits.resultatProduit.Code_produit
                            nouvelItem.Produit = ucListeProduits.resultatProduit
                            nouvelItem.Quantite1 = Nothing
                            nouvelItem.Quantite2 = Nothing
                            nouvelItem.Quantite3 = Nothing
                            nouvelItem.Quantite4 = Nothing
                            nouvelItem.Quantite5 = Nothing
                            nouvelItem.Quantite6 = Nothing
                            Dim newListProduit As List(Of TableauRation) = New List(Of TableauRation)
                            ' A grid with rows gets the list AddNewItem returns, copied by ToList
                            ' into a new list so that the grid refreshes. An empty grid starts a
                            ' new list.
                            If Not IsNothing(dgPreparation.ItemsSource) AndAlso dgPreparation.Items.Count > 0 Then
                                newListProduit = CType(dgPreparation.ItemsSource, List(Of TableauRation))
                                dgPreparation.ItemsSource = AddNewItem(Of TableauRation)(newListProduit, nouvelItem).ToList
                            Else
                                newListProduit.Add(nouvelItem)
                                dgPreparation.ItemsSource = newListProduit
                            End If
                        Case 2
                            Dim nouvelItem As New TableauRation
                            nouvelItem.Code_produit = ucListeProduits.resultatProduit.Code_produit
                            nouvelItem.Produit = ucListeProduits.resultatProduit
                            nouvelItem.Quantite1 = Nothing
                            nouvelItem.Quantite2 = Nothing
                            nouvelItem.Quantite3 = Nothing
                            nouvelItem.Quantite4 = Nothing
                            nouvelItem.Quantite5 = Nothing
                            nouvelItem.Quantite6 = Nothing
                            Dim newListProduit As List(Of TableauRation) = New List(Of TableauRation)
                            If Not IsNothing(dgMBauPic.ItemsSource) AndAlso dgMBauPic.Items.Count > 0 Then
                                newListProduit = CType(dgMBauPic.ItemsSource, List(Of TableauRation))
                                dgMBauPic.ItemsSource = AddNewItem(Of TableauRation)(newListProduit, nouvelItem).ToList
                            Else
                                newListProduit.Add(nouvelItem)
                                dgMBauPic.ItemsSource = newListProduit
                            End If
                        Case 3
                            Dim nouvelItem As New TableauRation
                            nouvelItem.Code_produit = ucListeProduits.resultatProduit.Code_produit
                            nouvelItem.Produit = ucListeProduits.resultatProduit
                            nouvelItem.Quantite1 = Nothing
                            nouvelItem.Quantite2 = Nothing
                            nouvelItem.Quantite3 = Nothing
                            Dim newListProduit As List(Of TableauRation) = New List(Of TableauRation)
                            If Not IsNothing(dgLactation.ItemsSource) AndAlso dgLactation.Items.Count > 0 Then
                                newListProduit = CType(dgLactation.ItemsSource, List(Of TableauRation))
                                dgLactation.ItemsSource = AddNewItem(Of TableauRation)(newListProduit, nouvelItem).ToList
                            Else
                                newListProduit.Add(nouvelItem)
                                dgLactation.ItemsSource = newListProduit
                            End If
                    End Select
            End Select

            ' Re-enabled whichever branch ran, since the double-click handlers disable it.
            LayoutRootResultats.IsEnabled = True
        End Sub

#End Region

#End Region

#Region "Code Java"
        ''' <summary>
        ''' Each copy button passes the source and target combos to CopierRation in the order given
        ''' by its name.
        ''' </summary>
        Private Sub BtnMilToDebClick(sender As Object, e As RoutedEventArgs) Handles btnMilToDeb.Click

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            CopierRation(cbRationLactationMilieu, cbRationLactationDebut)

        End Sub

        Private Sub BtnDebToMilClick(sender As Object, e As RoutedEventArgs) Handles btnDebToMil.Click

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            CopierRation(cbRationLactationDebut, cbRationLactationMilieu)

        End Sub

        Private Sub BtnFinToMilClick(sender As Object, e As RoutedEventArgs) Handles btnFinToMil.Click

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            CopierRation(cbRationLactationFin, cbRationLactationMilieu)

        End Sub

        Private Sub BtnMilToFinClick(sender As Object, e As RoutedEventArgs) Handles btnMilToFin.Click

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            CopierRation(cbRationLactationMilieu, cbRationLactationFin)

        End Sub


        ''' <summary>
        ''' The mask follows the layout's enabled state. It uses Hidden here, unlike the overlay
        ''' handlers, which use Collapsed.
        ''' </summary>
        Private Sub LayoutRootResultatsIsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles LayoutRootResultats.IsEnabledChanged
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            If LayoutRootResultats.IsEnabled Then
                UnenabledBorder.Visibility = Windows.Visibility.Hidden
            Else
                UnenabledBorder.Visibility = Windows.Visibility.Visible
            End If
        End Sub

        Private Sub LayoutRootParametrageIsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles LayoutRootParametrage.IsEnabledChanged
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            If LayoutRootParametrage.IsEnabled Then
                UnenabledBorder.Visibility = Windows.Visibility.Hidden
            Else
                UnenabledBorder.Visibility = Windows.Visibility.Visible
            End If
        End Sub

        ''' <summary>
        ''' Refuses to go on without a début ration, or when any row has Pourcentage_debut above
        ''' Pourcentage_mb; for example, 60 against 40 shows the message and stops. It then rebuilds
        ''' only what changed since the last snapshot, so edits already made on the results screen
        ''' survive a round trip. An efficacy control is re-initialised when there is no snapshot,
        ''' its Eolia list differs, or the item counts differ.
        ''' </summary>
        Private Sub BtnSuivantClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If IsNothing(cbRationLactationDebut.SelectedItem) Then
                MessageBox.Show(Traduire("Choisissez la ration début lactation !"), NOM_APPLI_AFFICHAGE)
                Exit Sub
            Else

                '-----vérifier que les pourcentages ne sont pas absurdes
                For i = 0 To stpITKChevre.Children.Count - 1
                    Dim element = CType(stpITKChevre.Children(i), ITKChevreLaitiere).GetItem
                    If element.Pourcentage_debut > element.Pourcentage_mb Then
                        MessageBox.Show(Traduire("Pourcentage de début ne doit pas dépasser le pourcentage de la mise bas"), NOM_APPLI_AFFICHAGE)
                        Exit Sub
                    End If
                Next


                If Not IsNothing(controleParamMBEolia) Then
                    If Not EstControleEgal(Of ProduitEolia)(lvEoliaMB.ItemsSource, controleParamMBEolia) _
                    Or lvEoliaMB.Items.Count <> optMBEfficaciteRes.GetItems.Count Then
                        '----- Chargement des produits Eolia MB -----
                        optMBEfficaciteRes.Init(lvEoliaMB.ItemsSource, NO_BLOC_MB, CODE_ETAPE_CL_MB, ViewModel.ITKEnCours)
                    End If
                Else
                    '----- Chargement des produits Eolia MB -----
                    optMBEfficaciteRes.Init(lvEoliaMB.ItemsSource, NO_BLOC_MB, CODE_ETAPE_CL_MB, ViewModel.ITKEnCours)
                End If

                If Not IsNothing(controleParamLactEolia) Then
                    If Not EstControleEgal(Of ProduitEolia)(lvEoliaLactation.ItemsSource, controleParamLactEolia) _
                 Or lvEoliaLactation.Items.Count <> optLactEfficaciteRes.GetItems.Count Then
                        '----- Chargement des produits Eolia Lact -----
                        optLactEfficaciteRes.Init(lvEoliaLactation.ItemsSource, NO_BLOC_LACTATION, CODE_ETAPE_CL_LACTATION, ViewModel.ITKEnCours)
                    End If
                Else
                    '----- Chargement des produits Eolia Lact -----
                    optLactEfficaciteRes.Init(lvEoliaLactation.ItemsSource, NO_BLOC_LACTATION, CODE_ETAPE_CL_LACTATION, ViewModel.ITKEnCours)
                End If

                ' The preparation grids are rebuilt only if the transition rows changed.
                If Not IsNothing(controleTransition) Then
                    listeTransitionITK = (From element In stpITKChevre.Children.Cast(Of Object)
                                              Select CType(element, ITKChevreLaitiere)).
                                             Select(Function(element) element.GetItem()).ToList
                    If Not EstControleEgal(listeTransitionITK, controleTransition) Then
                        RemplirTableauPreparation()
                    End If
                Else
                    RemplirTableauPreparation()
                End If

                ' The lactation grid is rebuilt when there is no snapshot, when the grid has no
                ' source, or when any of the three rations changed.
                If Not IsNothing(controleRationsLactation) AndAlso Not IsNothing(dgLactation.ItemsSource) Then
                    Dim newRationsLact As New List(Of Calcul)
                    newRationsLact.Add(cbRationLactationDebut.SelectedItem)
                    newRationsLact.Add(cbRationLactationMilieu.SelectedItem)
                    newRationsLact.Add(cbRationLactationFin.SelectedItem)
                    If Not EstControleEgal(newRationsLact, controleRationsLactation) Then
                        RemplirTableauLactation()
                    End If
                Else
                    RemplirTableauLactation()
                End If

                ChargeNomEleveur()
                RemplirControleResultats()
                AfficherEcran(EtatEcran.ECRAN_RESULTATS)
            End If
        End Sub


        ''' <summary>
        ''' Only opens the name dialog; the save itself happens in UCSasieNomValider.
        ''' </summary>
        Private Sub BtnSauvegarderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucSasieNom.Init(ViewModel.ITKEnCours, ITKState)

            ucSasieNom.Visibility = Windows.Visibility.Visible
            UnenabledBorder.Visibility = Windows.Visibility.Visible
        End Sub


        ''' <summary>
        ''' noBloc records which list opened the chooser so that UCChoixProduitEoliaValider writes
        ''' the result back to the same list.
        ''' </summary>
        Private Sub LvEoliaMBMouseUp(sender As Object, e As MouseButtonEventArgs) Handles lvEoliaMB.MouseUp

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucChoixProduitEolia.Init(lvEoliaMB.ItemsSource, NO_BLOC_MB)
            ucChoixProduitEolia.noBloc = NO_BLOC_MB
            UnenabledBorder.Visibility = Windows.Visibility.Visible
            ucChoixProduitEolia.Visibility = Windows.Visibility.Visible
        End Sub

        Private Sub LvEoliaLactMouseUp(sender As Object, e As MouseButtonEventArgs) Handles lvEoliaLactation.MouseUp

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucChoixProduitEolia.Init(lvEoliaLactation.ItemsSource, NO_BLOC_LACTATION)
            ucChoixProduitEolia.noBloc = NO_BLOC_LACTATION
            UnenabledBorder.Visibility = Windows.Visibility.Visible
            ucChoixProduitEolia.Visibility = Windows.Visibility.Visible
        End Sub

        Private Sub UCChoixProduitEoliaFermer(sender As Object, e As EventArgs) Handles ucChoixProduitEolia.Fermer

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
            UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        End Sub

        Private Sub UCChoixProduitEoliaValider(sender As Object, e As EventArgs) Handles ucChoixProduitEolia.Valider

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
            UnenabledBorder.Visibility = Windows.Visibility.Collapsed
            If ucChoixProduitEolia.noBloc = NO_BLOC_MB Then
                ' Setting the source to Nothing first forces a rebind even if listeResultats is
                ' the same instance.
                lvEoliaMB.ItemsSource = Nothing
                lvEoliaMB.ItemsSource = ucChoixProduitEolia.listeResultats
            Else
                lvEoliaLactation.ItemsSource = Nothing
                lvEoliaLactation.ItemsSource = ucChoixProduitEolia.listeResultats
            End If
        End Sub

        ''' <summary>
        ''' Returns False when the user picks Cancel or Yes; the caller then cancels the close. True
        ''' lets the close go on.
        ''' </summary>
        Private Function BtnAbandonneClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            If Not AbandonnerRoadBook Then
                If ModificationApportee() Then
                    ' Yes opens the save dialog and No continues closing; both Yes and Cancel
                    ' return False, so the close is stopped.
                    Dim reponse As Integer = MsgBox(Traduire("Voulez-vous enregistrer les changements effectués ? "), MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, Nothing)
                    If reponse = MsgBoxResult.Yes Then
                        BtnSauvegarderClick(sender, New RoutedEventArgs)
                        Return False
                    ElseIf reponse = MsgBoxResult.Cancel Then
                        Return False
                    End If
                End If

                ' The parent page reloads its ITK list before the editor goes away.
                ParentPage.ChargerListeITK()

                ' Only the band's close button closes the window here, after setting the flag so
                ' that CLClosing does not prompt again. When called from CLClosing, sender is the
                ' page, and returning True lets that close go on.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    AbandonnerRoadBook = True

                    Dim parentForm As Windows.Window = CType(Me.Parent, Windows.Window)
                    parentForm.Close()
                    Return True
                Else
                    Return True
                End If
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Runs for any window close not started by btnFermer. A False answer from
        ''' BtnAbandonneClick cancels the close.
        ''' </summary>
        Private Sub CLClosing(sender As Object, e As CancelEventArgs) Handles win.Closing
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            If Not AbandonnerRoadBook Then
                If Not BtnAbandonneClick(Me, New RoutedEventArgs) Then
                    e.Cancel = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Assumes the page is hosted directly in a Window. Assigning win hooks its Closing event.
        ''' </summary>
        Private Sub ChevreLaitiereLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            win = CType(Me.Parent, Windows.Window)
        End Sub

        ''' <summary>
        ''' The whole page is disabled while an efficacy control shows its comments, and enabled
        ''' again when they are hidden.
        ''' </summary>
        Private Sub AfficherCommentaires(sender As Object, e As EventArgs) Handles optLactEfficaciteRes.AfficherCommentaires, optMBEfficaciteRes.AfficherCommentaires
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            Me.IsEnabled = False
        End Sub

        Private Sub CacherCommentaires(sender As Object, e As EventArgs) Handles optLactEfficaciteRes.CacherCommentaires, optMBEfficaciteRes.CacherCommentaires
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            Me.IsEnabled = True
        End Sub

        ''' <summary>
        ''' Opens the product list in ITK mode; choosing an item there leads UCListeProduitsValider
        ''' to clone that ITK.
        ''' </summary>
        Private Sub BtnCreerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            ucListeProduits.Visibility = Windows.Visibility.Visible
            LayoutRootParametrage.IsEnabled = False
            ucListeProduits.LoadListITK(ViewModel.ITKEnCours)
        End Sub

        ''' <summary>
        ''' Each grid's double-click opens the product list for that grid's number, passing the rows
        ''' it already has.
        ''' </summary>
        Private Sub DgLactationMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgLactation.MouseDoubleClick
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            ucListeProduits.Visibility = Windows.Visibility.Visible
            LayoutRootResultats.IsEnabled = False
            ucListeProduits.LoadListProduits(NO_TABLEAU_LACTATION, ViewModel.ITKEnCours, dgLactation.ItemsSource)
        End Sub

        Private Sub DgMbDebutMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgPreparation.MouseDoubleClick

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucListeProduits.Visibility = Windows.Visibility.Visible
            LayoutRootResultats.IsEnabled = False
            ucListeProduits.LoadListProduits(NO_TABLEAU_MB_PREPARATION, ViewModel.ITKEnCours, dgPreparation.ItemsSource)

        End Sub

        Private Sub DgMBauPicMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgMBauPic.MouseDoubleClick

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ucListeProduits.Visibility = Windows.Visibility.Visible
            LayoutRootResultats.IsEnabled = False
            ucListeProduits.LoadListProduits(NO_TABLEAU_MB_PIC, ViewModel.ITKEnCours, dgMBauPic.ItemsSource)

        End Sub

#End Region

#Region "Charger affichage société"
        ''' <summary>
        ''' Presentation codes 1 and 2 use built-in images. Any other code looks in REP_INI for
        ''' LOGO_SOCIETE with a BMP extension, then a JPG one, using Dir, which returns an empty
        ''' string when no file matches. With neither file, the main logo is hidden.
        ''' </summary>
        Private Sub ChargerAffichageSociete()

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            Select Case GestionInterfaces.ApplicationJalveLio.Code_presentation
                Case 1 'Cynobex
                    imgCynobex.Source = LoadImageFromFile("/Images/CYNOBEX-nouveau.jpg")
                    imgIdeal.Source = LoadImageFromFile("/Images/Logos/IDEAL 02.jpg")
                    imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                    imgSaphirMB.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                    imgCarreSyvatro.Visibility = Windows.Visibility.Collapsed
                Case 2 'Syvatro
                    imgCynobex.Source = LoadImageFromFile("/Images/SYVATRO.png")
                    imgIdeal.Source = LoadImageFromFile("/Images/Logos/PIC_melbevan_system.jpg")
                    imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                    imgSaphirMB.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                    imgCarreSyvatro.Visibility = Windows.Visibility.Visible
                Case Else
                    If Dir(REP_INI & "\" & LOGO_SOCIETE & ".BMP", vbNormal) <> "" Then
                        imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".BMP")
                    ElseIf Dir(REP_INI & "\" & LOGO_SOCIETE & ".jpg", vbNormal) <> "" Then
                        imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".JPG")
                    Else
                        imgCynobex.Visibility = Windows.Visibility.Collapsed
                        imgCarreSyvatro.Visibility = Windows.Visibility.Visible
                    End If
            End Select

        End Sub
#End Region

        ''' <summary>
        ''' Builds one transition row from a ration quantity, passing 0 as the second Init argument.
        ''' These rows are 28 high, while saved transitions are shown 30 high.
        ''' </summary>
        Private Sub CreerItemITKChevre(item As QuantiteCalcul)
            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
            Dim ItemITK As New ITKChevreLaitiere
            ItemITK.Init(item, 0)
            ItemITK.Height = 28
            ItemITK.Width = 927
            ItemITK.Tag = item.ProduitX.Nom
            ItemITK.Visibility = Windows.Visibility.Visible
            stpITKChevre.Children.Add(ItemITK)
        End Sub

        ''' <summary>
        ''' Any change of début ration discards the current transition rows, including edited
        ''' percentages, and rebuilds one row per QuantiteCalcul of the new ration, sorted by
        ''' product name. Clearing the ration empties the rows. During Init, ChargerTransitionsITK
        ''' may then replace these rows with the saved ones.
        ''' </summary>
        Private Sub CbRationLactationDebutSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbRationLactationDebut.SelectionChanged

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

            ChargerLabelAvertissement()

            controleRation = CType(cbRationLactationDebut.SelectedItem, Calcul)
            If IsNothing(controleRation) Then
                stpITKChevre.Children.Clear()
                Exit Sub
            End If

            Dim requeteTransition = (From quanCal
                                 In Db.QuantiteCalcul
                                            Where quanCal.Code_calcul = controleRation.Code_calcul _
                                            And quanCal.Code_user = CODE_TECHNICIEN_BASE _
                                            And quanCal.Code_region_user = CODE_REGION_BASE _
                                            Select quanCal)


            Dim transitionsITK = (From quanCal
                                      In requeteTransition
                        Order By quanCal.ProduitX.Nom
                            Select quanCal).ToList()

            stpITKChevre.Children.Clear()

            For Each item In transitionsITK
                CreerItemITKChevre(item)
            Next

        End Sub

        ''' <summary>
        ''' Loads the current screen content into ITKEnCours before printing. The efficacy items and
        ''' comments go MB first, then lactation, and the grids go preparation, MB au pic, then
        ''' lactation. The print arguments are passed unchanged.
        ''' </summary>
        Private Sub BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick

            EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())


            ViewModel.ITKEnCours.ListeProduitsEolia = New List(Of List(Of ProduitEoliaITK))
            ViewModel.ITKEnCours.ListeProduitsEolia.Add(optMBEfficaciteRes.GetItems)
            ViewModel.ITKEnCours.ListeProduitsEolia.Add(optLactEfficaciteRes.GetItems)

            ViewModel.ITKEnCours.ListeCommentaires = New List(Of String)
            ViewModel.ITKEnCours.ListeCommentaires.Add(txtMBCommentaire.Text)
            ViewModel.ITKEnCours.ListeCommentaires.Add(txtLactCommentaire.Text)

            ViewModel.ITKEnCours.ListeTableaux = New List(Of DataGrid)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgPreparation)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgMBauPic)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgLactation)

            Dim imprimer As New ImpressionITK
            imprimer.SetITK(ViewModel.ITKEnCours)
            imprimer.Imprimer("", True)

        End Sub
    End Class

End Namespace
