' Drives a two-screen editor for a BL or BA ITK, with one set of step, block and ration codes
' chosen in Init. On the parametrage screen the user picks a start-of-lactation ration, whose
' product quantities become transition rows in stpITKBrebis, and picks Eolia products for the MB,
' lactation and flushing blocks; Next checks the rows and builds the result grids and efficiency
' controls. Each load or save snapshots the screen into the controle* fields, and
' ModificationApportee compares the live controls with those snapshots to decide whether closing
' needs a save prompt. Saving goes through the name dialog, then either inserts all parts or
' deletes and re-inserts them, and leaves ITKState at Modification. Init must run after
' construction, since nearly every method reads ViewModel.ITKEnCours.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LansaTro.Itineraires

Namespace Itineraires
Partial Public Class BrebisAllaitante
#Region "Declarations"
    ''' <summary>
    ''' Production codes that decide which rations cbRationLactationDebut offers: BL lists 10, 11
    ''' and 12, and BA lists 41. The same sets are checked again when a saved ration is reloaded.
    ''' </summary>
    Private Const CODE_BL_TARISSEMENT As Integer = 9
    Private Const CODE_BL_PREMIER_MOIS_TRAITE As Integer = 10
    Private Const CODE_BL_DEUXIEME_MOIS_TRAITE As Integer = 11
    Private Const CODE_BL_TROISIEME_MOIS_TRAITE As Integer = 12
    Private Const CODE_BA_LACTATION As Integer = 41
    Private Const CODE_BA_GESTATION As Integer = 40

    Private Const CODE_ATELIER_BL As Integer = 4
    Private Const CODE_ATELIER_BA As Integer = 7

    ''' <summary>
    ''' Code_type_itk values. Only the BL value sets EstBrebisLaitieres, so any other type takes the
    ''' BA step codes. ChangerTheme tests the BA value to pick the theme.
    ''' </summary>
    Private Const CODE_TYPE_ITK_BL As Integer = 2
    Private Const CODE_TYPE_ITK_BA As Integer = 3

    ''' <summary>
    ''' Step codes passed to every Eolia list, result table and quantity save. Init copies either
    ''' the BL trio (3, 4, 5) or the BA trio (6, 7, 8) into CodeEtapeMB, CodeEtapeLact and
    ''' CodeEtapeFlushing.
    ''' </summary>
    Private Const CODE_ETAPE_BL_AUTOUR_DE_MB As Integer = 3
    Private Const CODE_ETAPE_BL_LACTATION As Integer = 4
    Private Const CODE_ETAPE_BL_FLUSHING As Integer = 5
    Private Const CODE_ETAPE_BA_AUTOUR_DE_MB As Integer = 6
    Private Const CODE_ETAPE_BA_LACTATION As Integer = 7
    Private Const CODE_ETAPE_BA_FLUSHING As Integer = 8

    ''' <summary>
    ''' Block numbers shared by comments, efficiency controls and the Eolia chooser.
    ''' UCChoixProduitEoliaValider switches on them to know which list view receives the chosen
    ''' products.
    ''' </summary>
    Private Const NO_BLOC_PREPARATION_MB As Integer = 2
    Private Const NO_BLOC_LACTATION As Integer = 1
    Private Const NO_BLOC_FLUSHING As Integer = 3

    ''' <summary>
    ''' Assigned from Parent in BrebisLaitiereLoaded, which attaches the WithEvents Closing handler
    ''' BLClosing to the hosting window.
    ''' </summary>
    Private WithEvents Win As Window
    ''' <summary>
    ''' Set just before this control closes its own window, so BLClosing and any later
    ''' BtnAbandonneClick skip the save prompt instead of asking twice.
    ''' </summary>
    Private AbandonnerRoadBook As Boolean = False

    ''' <summary>
    ''' Current screen, written only by AfficherEcran. Saving, Eolia storage and product-dialog
    ''' validation all branch on it.
    ''' </summary>
    Private EcranEnCours As EtatEcran

    ''' <summary>
    ''' Creation, Modification or Clone as given to Init. Both save paths set it to Modification, so
    ''' later saves delete and re-insert instead of inserting again.
    ''' </summary>
    Public ITKState As State
    Private EstBrebisLaitieres As Boolean
    Public ParentPage As Param_Eleveur

    ''' <summary>
    ''' Snapshots taken by RemplirControleParametrage and RemplirControleResultats.
    ''' ModificationApportee compares the live controls with them, and BtnSuivantClick uses them to
    ''' skip rebuilding unchanged Eolia controls and grids.
    ''' </summary>
    Private controleLactationBA As List(Of TableauRation)
    Private controleLactationBL As List(Of TableauRation)
    Private controlePreparationMB As List(Of TableauRation)
    Private controleLactEolia As Object
    Private controleMBEolia As Object
    Private controleFlushingEolia As Object
    Private controleLactCommentaire As String
    Private controleMBCommentaire As String
    Private controleFlushingCommentaire As String
    Private controleRationLactation As Calcul
    ''' <summary>
    ''' controleTransition is the snapshot. listeTransitionITK is the working list, read back from
    ''' the rows of stpITKBrebis whenever tables are built, snapshots are taken or transitions are
    ''' saved.
    ''' </summary>
    Private controleTransition As List(Of TransitionITK)
    Private listeTransitionITK As List(Of TransitionITK)
    Private controleParamMBEolia As List(Of ProduitEolia)
    Private controleParamLactEolia As List(Of ProduitEolia)
    Private controleParamFlushingEolia As List(Of ProduitEolia)

    ''' <summary>
    ''' Step codes for the current ITK type, fixed in Init before any list or table is loaded.
    ''' </summary>
    Private CodeEtapeMB As Integer
    Private CodeEtapeLact As Integer
    Private CodeEtapeFlushing As Integer

    Private ViewModel As New BrebisAllaitanteViewModel

#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Prepares the hidden overlays (product list, Eolia chooser, name entry, disabling border)
    ''' centred over the page and shows the parametrage screen. No ITK is loaded until Init runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitITK()

        LayoutRootResultats.Visibility = Windows.Visibility.Collapsed
        LayoutRootParametrage.Visibility = Windows.Visibility.Visible
        ucListeProduits.VerticalAlignment = Windows.VerticalAlignment.Center
        ucListeProduits.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ucChoixProduitEolia.VerticalAlignment = Windows.VerticalAlignment.Center
        ucChoixProduitEolia.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ucSasieNom.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ucSasieNom.VerticalAlignment = Windows.VerticalAlignment.Center
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        ucSasieNom.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed

        AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)
    End Sub

    ''' <summary>
    ''' Loads or clones the ITK, then derives the type-specific codes before any list is filled,
    ''' because the Eolia lists, ration list and saved tables all take those codes. For Modification
    ''' and Clone the saved ration is reselected, which through SelectionChanged rebuilds the rows
    ''' from that ration's quantities. ChargerTransitionsITK may then replace them with saved
    ''' transitions; only when it succeeds and results were saved does the results screen open with
    ''' its saved data.
    ''' </summary>
    Public Sub Init(ByVal newITK As ITK, ByVal newState As State, ByVal pageEleveur As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerAffichageSociete()

        Me.ITKState = newState
        Me.ParentPage = pageEleveur
        ' A cloned ITK is not in Modification state, so its first save goes through the insert
        ' branch.
        If Me.ITKState <> State.Clone Then
            ViewModel.OpenITK(newITK)
        Else
            ViewModel.CloneITK(newITK)
        End If

        ' Must be set before the step codes, the ration list and the theme are chosen, since all
        ' of them branch on this flag.
        EstBrebisLaitieres = ViewModel.ITKEnCours.Code_type_itk = CODE_TYPE_ITK_BL
        ' Shows the pick-a-ration warning while nothing is selected. SelectionChanged runs it
        ' again once a ration is chosen.
        ChargerLabelAvertissement()
        ChangerTheme()
        If EstBrebisLaitieres Then
            CodeEtapeMB = CODE_ETAPE_BL_AUTOUR_DE_MB
            CodeEtapeLact = CODE_ETAPE_BL_LACTATION
            CodeEtapeFlushing = CODE_ETAPE_BL_FLUSHING
        Else
            CodeEtapeMB = CODE_ETAPE_BA_AUTOUR_DE_MB
            CodeEtapeLact = CODE_ETAPE_BA_LACTATION
            CodeEtapeFlushing = CODE_ETAPE_BA_FLUSHING
        End If
        ' A new ITK gets the default Eolia lists for each step; an existing or cloned one loads
        ' its stored choices.
        If Me.ITKState = State.Creation Then
            InitialiserListesEolia()
        Else
            ChargerListesEolia()
        End If
        ' The ration list has to be filled before ChargeRationsEnregistrees looks for the saved
        ' ration in it.
        InitialiserListeRationLactation()

        Select Case Me.ITKState
            Case State.Modification, State.Clone
                ChargeRationsEnregistrees()
                ' A False result (no ration, or different product sets) keeps the parametrage
                ' screen even when results were saved.
                If ChargerTransitionsITK() Then
                    If ViewModel.EstResultatsSauvegardes Then
                        ' Efficiency controls are loaded from the stored ITK per step and block,
                        ' for example the MB control with the MB step code and block 2.
                        optPrepMBEfficacite.Load(ViewModel.ITKEnCours.Code_itk, CodeEtapeMB, NO_BLOC_PREPARATION_MB, ViewModel.ITKEnCours)
                        optLactEfficacite.Load(ViewModel.ITKEnCours.Code_itk, CodeEtapeLact, NO_BLOC_LACTATION, ViewModel.ITKEnCours)
                        optEfficaciteFlushing.Load(ViewModel.ITKEnCours.Code_itk, CodeEtapeFlushing, NO_BLOC_FLUSHING, ViewModel.ITKEnCours)
                        ChargeCommentaires()
                        ChargeTableaux()
                        ChargeNomEleveur()
                        RemplirControleResultats()
                        AfficherEcran(EtatEcran.ECRAN_RESULTATS)
                    End If
                End If
        End Select
        ' Snapshots are taken after all loading, so ModificationApportee starts from False for an
        ' untouched screen.
        RemplirControleParametrage()
        RemplirControleResultats()
    End Sub

    ''' <summary>
    ''' Fills the three Eolia list views with the defaults for each step code. An exception is
    ''' logged and swallowed, leaving the remaining lists as they were.
    ''' </summary>
    Private Sub InitialiserListesEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            lvEoliaMB.ItemsSource = ViewModel.InitialiserListesEolia(CodeEtapeMB)
            lvEoliaLact.ItemsSource = ViewModel.InitialiserListesEolia(CodeEtapeLact)
            lvEoliaFlushing.ItemsSource = ViewModel.InitialiserListesEolia(CodeEtapeFlushing)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Works like InitialiserListesEolia but loads the products stored for the ITK. Exceptions are
    ''' likewise only logged.
    ''' </summary>
    Private Sub ChargerListesEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            lvEoliaMB.ItemsSource = ViewModel.ChargerListesEolia(CodeEtapeMB)
            lvEoliaLact.ItemsSource = ViewModel.ChargerListesEolia(CodeEtapeLact)
            lvEoliaFlushing.ItemsSource = ViewModel.ChargerListesEolia(CodeEtapeFlushing)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' BL offers rations with the three codes 10, 11 and 12, and BA only code 41. The result
    ''' becomes the combo source that ChargeRationsEnregistrees and SelectionChanged work on.
    ''' </summary>
    Private Sub InitialiserListeRationLactation()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If EstBrebisLaitieres Then
                cbRationLactationDebut.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer) From {CODE_BL_PREMIER_MOIS_TRAITE, CODE_BL_DEUXIEME_MOIS_TRAITE, CODE_BL_TROISIEME_MOIS_TRAITE})
            Else
                cbRationLactationDebut.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer) From {CODE_BA_LACTATION})
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Finds ration number 1 saved for this ITK and selects it in cbRationLactationDebut.
    ''' SingleOrDefault throws on more than one matching row, and that exception is only logged.
    ''' When the ration is not among the offered items, a new entry is appended to the combo source
    ''' and selected, so an ITK can still show a ration the list no longer offers.
    ''' </summary>
    Private Sub ChargeRationsEnregistrees()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Matches on the ITK code plus the base technician and region codes that every query
            ' in this class uses.
            Dim rationLactationDebut = (From calITK In db.CalculITK
                                        Where calITK.Code_ITK = ViewModel.ITKEnCours.Code_itk _
                                        And calITK.Code_user = CODE_TECHNICIEN_BASE _
                                        And calITK.Code_region_user = CODE_REGION_BASE _
                                        And calITK.No_ration = 1
                                        Select calITK.CalculX).SingleOrDefault
            If Not IsNothing(rationLactationDebut) Then
                If Not IsNothing(rationLactationDebut) Then
                    Dim estPresente As Boolean = False
                    ' Matches by Code_calcul rather than by reference. The loop never exits early,
                    ' so the last match is the one left selected.
                    For Each rationListe In cbRationLactationDebut.ItemsSource
                        If rationListe.Code_calcul = rationLactationDebut.Code_calcul Then
                            estPresente = True
                            cbRationLactationDebut.SelectedItem = rationListe
                        End If
                    Next

                    If Not estPresente Then
                        ' The entry appended is a new Calcul filled by CopyFrom. The name prefix
                        ' below is applied to it, not to rationLactationDebut.
                        Dim newRation As New Calcul
                        newRation.CopyFrom(rationLactationDebut)
                        Dim rationLactations As New List(Of Integer)
                        If EstBrebisLaitieres Then
                            rationLactations.Add(CODE_BL_PREMIER_MOIS_TRAITE)
                            rationLactations.Add(CODE_BL_DEUXIEME_MOIS_TRAITE)
                            rationLactations.Add(CODE_BL_TROISIEME_MOIS_TRAITE)
                        Else
                            rationLactations.Add(CODE_BA_LACTATION)
                        End If
                        If Not newRation.Archive Or Not rationLactations.Contains(newRation.Code_production) Then
                            newRation.Nom = "*" & newRation.Nom
                        End If
                        ' When the combo had no source yet, a new list is started and the saved
                        ' ration becomes its only item.
                        Dim ListeRations As List(Of Calcul) = cbRationLactationDebut.ItemsSource
                        If IsNothing(ListeRations) Then ListeRations = New List(Of Calcul)
                        ListeRations.Add(newRation)
                        cbRationLactationDebut.ItemsSource = ListeRations
                        cbRationLactationDebut.SelectedItem = newRation
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ChargeCommentaires()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        txtPrepCommentaire.Text = ViewModel.ChargeCommentaires(NO_BLOC_PREPARATION_MB)
        txtLactCommentaire.Text = ViewModel.ChargeCommentaires(NO_BLOC_LACTATION)
        txtFlushingCommentaire.Text = ViewModel.ChargeCommentaires(NO_BLOC_FLUSHING)
    End Sub

    ''' <summary>
    ''' Restores the saved transition rows only when the saved products match the products of the
    ''' selected ration exactly. Returns False when no ration is selected or when the product sets
    ''' differ, and the caller then stays on the parametrage screen with the rows built from the
    ''' ration's quantities. When both lists are empty it returns True without touching the rows.
    ''' </summary>
    Private Function ChargerTransitionsITK() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(cbRationLactationDebut.SelectedItem) Then Return False
        ' Late-bound read of Code_calcul on the selected item. It identifies the ration whose
        ' QuantiteCalcul products are compared below.
        Dim code_calcul As Integer = cbRationLactationDebut.SelectedItem.code_calcul

        Dim listeTransitionITKInBase As List(Of TransitionITK) = (From tranITK In db.TransitionITK
                                                                  Where tranITK.Code_ITK = ViewModel.ITKEnCours.Code_itk _
                                                            And tranITK.Code_user = CODE_TECHNICIEN_BASE _
                                                            And tranITK.Code_region_user = CODE_REGION_BASE
                                                                  Select tranITK).ToList
        ' Both product-code lists are sorted ascending before the comparison. For example, saved
        ' codes {12, 3} become {3, 12} and match a ration listing 3 then 12.
        Dim listeCodeProduitTransitionITKInBase As List(Of Integer) = (From source In listeTransitionITKInBase
                                                                       Select source.Code_produit).OrderBy(Function(Code_produit) Code_produit).ToList

        Dim listeCodeProduitQuantiteCalcul As List(Of Integer) = (From source In db.QuantiteCalcul
                                        Where source.Code_user = CODE_TECHNICIEN_BASE _
                                        And source.Code_region_user = CODE_REGION_BASE _
                                        And source.Code_calcul = code_calcul
                                        Order By source.Code_produit
                                        Select source.Code_produit).ToList

        ' Rows are rebuilt only when the sorted product codes of the saved transitions match those
        ' of the selected ration's quantities.
        If FunctionsApplication.EstListesEgales(listeCodeProduitQuantiteCalcul, listeCodeProduitTransitionITKInBase) Then
            If Not IsNothing(cbRationLactationDebut.SelectedItem) Then
                If listeTransitionITKInBase.Count > 0 Then
                    ' Rows built by SelectionChanged are discarded and one row per saved
                    ' transition is created. Tag carries the product name, as in
                    ' CreerItemITKBrebis.
                    stpITKBrebis.Children.Clear()
                    For Each element In listeTransitionITKInBase
                        Dim newITKBrebisLaitiere As New ITKBrebisLaitiere
                        newITKBrebisLaitiere.Load(element, code_calcul)
                        newITKBrebisLaitiere.Tag = element.ProduitX.Nom
                        newITKBrebisLaitiere.Visibility = Windows.Visibility.Visible

                        stpITKBrebis.Children.Add(newITKBrebisLaitiere)
                    Next
                End If

                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the saved result grids. Only the lactation grid matching the ITK type is filled; the
    ''' other keeps its source.
    ''' </summary>
    Private Sub ChargeTableaux()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        dgPreparation.ItemsSource = ViewModel.ChargeTableaux(Me.CodeEtapeMB, 1, True)
        If EstBrebisLaitieres Then
            dgLactationBL.ItemsSource = ViewModel.ChargeTableaux(Me.CodeEtapeLact, 1, EstBrebisLaitieres)
        Else
            dgLactationBA.ItemsSource = ViewModel.ChargeTableaux(Me.CodeEtapeLact, 1, EstBrebisLaitieres)
        End If
    End Sub

    ''' <summary>
    ''' Serves BA as well as BL: reads each transition row back, lets the view model compute the
    ''' preparation and lactation rows from them and the selected ration, then assigns the filled
    ''' lists to the grids. Any exception is logged and the grids keep their previous sources.
    ''' </summary>
    Private Sub RemplirTableauLactationBL()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim itemsourceLactation As New List(Of TableauRation)
        Dim itemsourcePreparation As New List(Of TableauRation)
        Try
            ' Every child of stpITKBrebis is cast to ITKBrebisLaitiere. Any other element there
            ' would throw, and the catch would leave the grids unchanged.
            listeTransitionITK = (From element In stpITKBrebis.Children.Cast(Of Object) Select DirectCast(element, ITKBrebisLaitiere)).Select(Function(element) element.GetItem).ToList

            ' The two new empty lists are filled by the view model and only then bound to the
            ' grids.
            ViewModel.RemplirTableauLactationBL(listeTransitionITK, cbRationLactationDebut.SelectedItem, _
                                                itemsourcePreparation, itemsourceLactation, stpITKBrebis.Children, EstBrebisLaitieres)

            dgPreparation.ItemsSource = itemsourcePreparation
            If EstBrebisLaitieres Then
                dgLactationBL.ItemsSource = itemsourceLactation
            Else
                dgLactationBA.ItemsSource = itemsourceLactation
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region

#Region "Remplissage controle"
    ''' <summary>
    ''' Snapshots the parametrage screen: the three Eolia lists, a separate Calcul filled from the
    ''' selected ration, and the transitions read from the rows.
    ''' </summary>
    Private Sub RemplirControleParametrage()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.RemplirListeContorle(Of ProduitEolia)(lvEoliaMB.ItemsSource, controleParamMBEolia)
        FunctionsApplication.RemplirListeContorle(Of ProduitEolia)(lvEoliaLact.ItemsSource, controleParamLactEolia)
        FunctionsApplication.RemplirListeContorle(Of ProduitEolia)(lvEoliaFlushing.ItemsSource, controleParamFlushingEolia)
        ' Nothing is kept when no ration is selected, so ModificationApportee then compares
        ' Nothing with the current selection.
        If Not IsNothing(cbRationLactationDebut.SelectedItem) Then
            controleRationLactation = New Calcul
            controleRationLactation.CopyFrom(cbRationLactationDebut.SelectedItem)
        Else
            controleRationLactation = Nothing
        End If

        ' The baseline is read from the rows on screen, so pressing Next without editing them
        ' leaves the transitions equal to it.
        listeTransitionITK = (From element In stpITKBrebis.Children.Cast(Of Object) Select DirectCast(element, ITKBrebisLaitiere)).Select(Function(element) element.GetItem).ToList
        FunctionsApplication.RemplirListeContorle(Of TransitionITK)(listeTransitionITK, controleTransition)
    End Sub

    ''' <summary>
    ''' Snapshots the results screen: the preparation grid, the lactation grid of the current type,
    ''' the three efficiency controls' data and the three comment texts.
    ''' </summary>
    Private Sub RemplirControleResultats()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case EstBrebisLaitieres
            Case True
                FunctionsApplication.RemplirListeContorle(Of TableauRation)(dgPreparation.ItemsSource, controlePreparationMB)
                FunctionsApplication.RemplirListeContorle(Of TableauRation)(dgLactationBL.ItemsSource, controleLactationBL)
            Case False
                FunctionsApplication.RemplirListeContorle(Of TableauRation)(dgPreparation.ItemsSource, controlePreparationMB)
                FunctionsApplication.RemplirListeContorle(Of TableauRation)(dgLactationBA.ItemsSource, controleLactationBA)
        End Select

        ' The efficiency controls' DataContext holds the ProduitEoliaITK items that are
        ' snapshotted.
        FunctionsApplication.RemplirListeContorle(Of ProduitEoliaITK)(optPrepMBEfficacite.DataContext, controleMBEolia)
        FunctionsApplication.RemplirListeContorle(Of ProduitEoliaITK)(optLactEfficacite.DataContext, controleLactEolia)
        FunctionsApplication.RemplirListeContorle(Of ProduitEoliaITK)(optEfficaciteFlushing.DataContext, controleFlushingEolia)

        ' These strings must be set before ModificationApportee runs, since it calls Equals on
        ' them.
        controleMBCommentaire = txtPrepCommentaire.Text
        controleLactCommentaire = txtLactCommentaire.Text
        controleFlushingCommentaire = txtFlushingCommentaire.Text
    End Sub

#End Region

#Region "Ajout Modification Base"
    ''' <summary>
    ''' Stores each comment box under its block number.
    ''' </summary>
    Private Sub AjouterCommentaires()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ViewModel.AjouterCommentaires(txtPrepCommentaire.Text, NO_BLOC_PREPARATION_MB)
        ViewModel.AjouterCommentaires(txtLactCommentaire.Text, NO_BLOC_LACTATION)
        ViewModel.AjouterCommentaires(txtFlushingCommentaire.Text, NO_BLOC_FLUSHING)
    End Sub

    ''' <summary>
    ''' The Eolia data stored depends on the current screen: on parametrage, the chosen ProduitEolia
    ''' lists; on results, the ProduitEoliaITK items of the efficiency controls. Both pass the lists
    ''' in the order lactation, MB, flushing, matching the order of the step-code list.
    ''' </summary>
    Private Sub AjouterProduitsEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
            ViewModel.AjouterProduitsEoliaParametrage(New List(Of List(Of ProduitEolia)) From {lvEoliaLact.ItemsSource,
                                        lvEoliaMB.ItemsSource, lvEoliaFlushing.ItemsSource},
                                                New List(Of Integer) From {CodeEtapeLact, CodeEtapeMB, CodeEtapeFlushing})
        Else
            ViewModel.AjouterProduitsEoliaResultats(New List(Of List(Of ProduitEoliaITK)) From {optLactEfficacite.GetItems,
                                                optPrepMBEfficacite.GetItems, optEfficaciteFlushing.GetItems},
                                            New List(Of Integer) From {CodeEtapeLact, CodeEtapeMB, CodeEtapeFlushing})
        End If
    End Sub

    ''' <summary>
    ''' Saves the selected ration as ration number 1, the same number ChargeRationsEnregistrees
    ''' reads back.
    ''' </summary>
    Private Sub AjouterCalculITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ViewModel.AjouterCalculITK(New List(Of Calcul) From {cbRationLactationDebut.SelectedItem}, 1)
    End Sub
    ''' <summary>
    ''' Reads the transitions from the rows on screen at save time, which also refreshes
    ''' listeTransitionITK.
    ''' </summary>
    Private Sub AjouterTransitionITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        listeTransitionITK = (From element In stpITKBrebis.Children.Cast(Of Object) Select DirectCast(element, ITKBrebisLaitiere)).Select(Function(element) element.GetItem).ToList
        ViewModel.AjouterTransitionITK(listeTransitionITK)
    End Sub

    ''' <summary>
    ''' Saves the preparation grid under the MB step and the lactation grid of the current type
    ''' under the lactation step. TryCast gives Nothing when a grid source is not a List(Of
    ''' TableauRation).
    ''' </summary>
    Private Sub AjouterQuantiteProduitsITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ViewModel.AjouterQuantiteProduitsITK(TryCast(dgPreparation.ItemsSource, List(Of TableauRation)), 1, CodeEtapeMB, 4)
        If EstBrebisLaitieres Then
            ViewModel.AjouterQuantiteProduitsITK(TryCast(dgLactationBL.ItemsSource, List(Of TableauRation)), 1, CodeEtapeLact, 4)
        Else
            ViewModel.AjouterQuantiteProduitsITK(TryCast(dgLactationBA.ItemsSource, List(Of TableauRation)), 1, CodeEtapeLact, 3)
        End If
    End Sub

    ''' <summary>
    ''' Called only for BA, with the sevrage comments taken from dgLactationBA.
    ''' </summary>
    Private Sub AjouterCommentaireSevrageITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ViewModel.AjouterCommentaireSevrageITK(dgLactationBA.ItemsSource)
    End Sub

    Private Sub ModifierCommentaires()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Each Modifier method deletes everything of its kind for the ITK, then adds the current
        ' data through the matching Ajouter method.
        ITKViewModel.SupprimerCommentaires(ViewModel.ITKEnCours)
        AjouterCommentaires()
    End Sub

    Private Sub ModifierProduitsEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ITKViewModel.SupprimerProduitsEolia(ViewModel.ITKEnCours)
        AjouterProduitsEolia()
    End Sub

    Private Sub ModifierCalculITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ITKViewModel.SupprimerCalculITK(ViewModel.ITKEnCours)
        AjouterCalculITK()
    End Sub

    Private Sub ModifierTransitionITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ITKViewModel.SupprimerTransitionITK(ViewModel.ITKEnCours)
        AjouterTransitionITK()
    End Sub

    Private Sub ModifierQuantiteProduitsITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ITKViewModel.SupprimerQuantiteProduitsITK(ViewModel.ITKEnCours)
        AjouterQuantiteProduitsITK()
    End Sub

    Private Sub ModifierCommentaireSevrageITK()
        ITKViewModel.SupprimerCommentaireSevrageITK(ViewModel.ITKEnCours)
        AjouterCommentaireSevrageITK()
    End Sub


#End Region

#Region "Enregistrements"
    ''' <summary>
    ''' Returns True at the first difference between the live controls and the snapshots, checking
    ''' the ration, Eolia lists, transitions, result grids, efficiency controls, then comments.
    ''' Transitions are compared using listeTransitionITK as last captured, not a fresh read of the
    ''' rows. When nothing differs it returns False and closing proceeds without a prompt.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim estRationEgale As Boolean = FunctionsApplication.EstClassEgal(cbRationLactationDebut.SelectedItem, controleRationLactation)
        If Not estRationEgale Then
            Return True
        End If

        Dim estLabelLactEolia As Boolean = FunctionsApplication.EstControleEgal(Of ProduitEolia)(lvEoliaLact.ItemsSource, controleParamLactEolia)
        If Not estLabelLactEolia Then
            Return True
        End If

        Dim estLabelMBEolia As Boolean = EstControleEgal(Of ProduitEolia)(lvEoliaMB.ItemsSource, controleParamMBEolia)
        If Not estLabelMBEolia Then
            Return True
        End If

        Dim estLabelFlushingEolia As Boolean = EstControleEgal(Of ProduitEolia)(lvEoliaFlushing.ItemsSource, controleParamFlushingEolia)
        If Not estLabelFlushingEolia Then
            Return True
        End If

        Dim estEgalTransitionITK = EstControleEgal(Of TransitionITK)(listeTransitionITK, controleTransition)
        If Not estEgalTransitionITK Then
            Return True
        End If

        Dim estEgalDgPreparation As Boolean = EstControleEgal(Of TableauRation)(dgPreparation.ItemsSource, controlePreparationMB)
        If Not estEgalDgPreparation Then
            Return True
        End If

        ' Only the lactation grid of the current type is compared, matching what
        ' RemplirControleResultats snapshotted.
        Select Case EstBrebisLaitieres
            Case True
                Dim estEgalDgLactation As Boolean = FunctionsApplication.EstControleEgal(Of TableauRation)(dgLactationBL.ItemsSource, controleLactationBL)
                If Not estEgalDgLactation Then
                    Return True
                End If
            Case False
                Dim estEgalDgLactation As Boolean = FunctionsApplication.EstControleEgal(Of TableauRation)(dgLactationBA.ItemsSource, controleLactationBA)
                If Not estEgalDgLactation Then
                    Return True
                End If
        End Select

        Dim estEgalPrepMBEfficacite As Boolean = EstControleEgal(Of ProduitEoliaITK)(optPrepMBEfficacite.DataContext, controleMBEolia)
        If Not estEgalPrepMBEfficacite Then
            Return True
        End If

        Dim estEgalLactEfficacite As Boolean = EstControleEgal(Of ProduitEoliaITK)(optLactEfficacite.DataContext, controleLactEolia)
        If Not estEgalLactEfficacite Then
            Return True
        End If

        Dim estEgalFlushingEfficacite As Boolean = EstControleEgal(Of ProduitEoliaITK)(optEfficaciteFlushing.DataContext, controleFlushingEolia)
        If Not estEgalFlushingEfficacite Then
            Return True
        End If

        ' Equals is called on the snapshot strings, which Init sets through
        ' RemplirControleResultats.
        Dim estEgaluxCommentaireMB As Boolean = controleMBCommentaire.Equals(txtPrepCommentaire.Text)
        If Not estEgaluxCommentaireMB Then
            Return True
        End If
        Dim estEgaluxCommentaireFlushing As Boolean = controleFlushingCommentaire.Equals(txtFlushingCommentaire.Text)
        If Not estEgaluxCommentaireFlushing Then
            Return True
        End If
        Dim estEgalCommentaireLact As Boolean = controleLactCommentaire.Equals(txtLactCommentaire.Text)
        If Not estEgalCommentaireLact Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Saves what the parametrage screen holds: the ITK, ration, Eolia products and transitions,
    ''' without comments or result quantities. Both branches save the ITK before its parts. The
    ''' snapshots are then retaken, so closing right after the save brings no prompt.
    ''' </summary>
    Private Sub EnregistrerParametrage()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case ITKState
            Case State.Modification
                ViewModel.ModifierITK()
                ModifierCalculITK()
                ModifierProduitsEolia()
                ModifierTransitionITK()
            Case Else
                ViewModel.AjouterITK()
                AjouterCalculITK()
                AjouterProduitsEolia()
                AjouterTransitionITK()
        End Select

        ' From here on, any save updates the existing ITK instead of inserting it.
        ITKState = State.Modification

        RemplirControleParametrage()
        RemplirControleResultats()
    End Sub

    ''' <summary>
    ''' Saves everything: the parametrage parts plus comments and result quantities, and for BA the
    ''' sevrage comments. AjouterProduitsEolia stores the efficiency-control items here, because
    ''' EcranEnCours is the results screen.
    ''' </summary>
    Private Sub EnregistrerResultats()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case ITKState
            Case State.Modification
                ViewModel.ModifierITK()
                ModifierCommentaires()
                ModifierCalculITK()
                ModifierProduitsEolia()
                ModifierTransitionITK()
                ModifierQuantiteProduitsITK()
                ' Sevrage comments exist only for BA, read from dgLactationBA.
                If Not EstBrebisLaitieres Then ModifierCommentaireSevrageITK()
            Case Else
                ViewModel.AjouterITK()
                AjouterCommentaires()
                AjouterCalculITK()
                AjouterProduitsEolia()
                AjouterTransitionITK()
                AjouterQuantiteProduitsITK()
                If Not EstBrebisLaitieres Then AjouterCommentaireSevrageITK()
        End Select
        ITKState = State.Modification

        RemplirControleParametrage()
        RemplirControleResultats()
    End Sub

    ''' <summary>
    ''' Shows the name of the ITK's EleveurX on the results screen.
    ''' </summary>
    Private Sub ChargeNomEleveur()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        lblNom.Text = ViewModel.ITKEnCours.EleveurX.Nom
    End Sub

    ''' <summary>
    ''' While no ration is selected, warns the user to pick the start-of-lactation ration, naming
    ''' the box by its BL or BA label text. Hides the warning otherwise.
    ''' </summary>
    Private Sub ChargerLabelAvertissement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(cbRationLactationDebut.SelectedItem) Then
            If EstBrebisLaitieres Then
                lblAvertissement.Text = Traduire("Choisissez en 1er la ration début lactation dans l'encart ""TRAITE"" ci-dessus", False, False, "")
            Else
                lblAvertissement.Text = Traduire("Choisissez en 1er la ration début lactation dans l'encart ""LACTATION"" ci dessus", False, False, "")
            End If
            lblAvertissement.Visibility = Windows.Visibility.Visible
        Else
            lblAvertissement.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

#End Region

#Region "Affichage Ecrans"

    ''' <summary>
    ''' Shows the overlay border while the results layout is disabled. Hidden, unlike Collapsed,
    ''' keeps the border's layout space when the layout is enabled again.
    ''' </summary>
    Private Sub LayoutRootResultatsIsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles LayoutRootResultats.IsEnabledChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If LayoutRootResultats.IsEnabled Then
            UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Else
            UnenabledBorder.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub LayoutRootParametrageIsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles LayoutRootParametrage.IsEnabledChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If LayoutRootParametrage.IsEnabled Then
            UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Else
            UnenabledBorder.Visibility = Windows.Visibility.Visible
        End If
    End Sub

#End Region

#Region "Gestion BandeauBouton"
    ''' <summary>
    ''' Opens the product list dialog over a disabled parametrage screen to pick another ITK.
    ''' UCListeProduitsValider then re-inits with that ITK as a Clone.
    ''' </summary>
    Private Sub BtnCreerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootParametrage.IsEnabled = False
        ucListeProduits.LoadListITK(ViewModel.ITKEnCours)
    End Sub

    ''' <summary>
    ''' Saving asks for a name first. The save itself happens in UCSasieNomValider on the dialog's
    ''' Valider event.
    ''' </summary>
    Private Sub BtnSauvegarderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucSasieNom.Init(ViewModel.ITKEnCours, ITKState)
        ucSasieNom.Visibility = Windows.Visibility.Visible
        UnenabledBorder.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Goes to the results screen after checking that a ration is chosen and that no row has a
    ''' start percentage above its MB percentage; for example, start 60 with MB 50 stops with a
    ''' message. Each efficiency control is rebuilt only when there is no snapshot, its Eolia list
    ''' differs from the snapshot, or its item count no longer matches. Settings entered earlier
    ''' therefore survive a round trip, and the grids follow a similar rule.
    ''' </summary>
    Private Sub BtnSuivantClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(cbRationLactationDebut.SelectedItem) Then
            If EstBrebisLaitieres Then
                MessageBox.Show(Traduire("Choisissez la ration début lactation dans l'encart ""TRAITE""!", False, False, ""), NOM_APPLI_AFFICHAGE)
            Else
                MessageBox.Show(Traduire("Choisissez la ration début lactation dans l'encart ""LACTATION""!", False, False, ""), NOM_APPLI_AFFICHAGE)
            End If
        Else
            For cptrationTransition = 0 To stpITKBrebis.Children.Count - 1
                Dim newITKBrebisLaitere = DirectCast(stpITKBrebis.Children(cptrationTransition), ITKBrebisLaitiere)
                Dim transition = newITKBrebisLaitere.GetItem
                If transition.Pourcentage_debut > transition.Pourcentage_mb Then
                    MessageBox.Show(Traduire("Pourcentage de début ne doit pas dépasser le pourcentage de la mise bas", False, False, ""), NOM_APPLI_AFFICHAGE)
                    Return
                End If
            Next

            ' CHARGE : charger produit eolia
            If Not IsNothing(controleParamMBEolia) Then
                ' The count test catches a control built for 2 products while the list now holds
                ' 3, even when the list still equals its snapshot.
                If Not EstControleEgal(Of ProduitEolia)(lvEoliaMB.ItemsSource, controleParamMBEolia) Or Not lvEoliaMB.Items.Count = optPrepMBEfficacite.GetItems.Count Then
                    optPrepMBEfficacite.Init(lvEoliaMB.ItemsSource, CodeEtapeMB, NO_BLOC_PREPARATION_MB, ViewModel.ITKEnCours)
                End If
            Else
                optPrepMBEfficacite.Init(lvEoliaMB.ItemsSource, CodeEtapeMB, NO_BLOC_PREPARATION_MB, ViewModel.ITKEnCours)
            End If

            If Not IsNothing(controleParamLactEolia) Then
                If Not EstControleEgal(Of ProduitEolia)(lvEoliaLact.ItemsSource, controleParamLactEolia) Or Not lvEoliaLact.Items.Count = optLactEfficacite.GetItems.Count Then
                    optLactEfficacite.Init(lvEoliaLact.ItemsSource, CodeEtapeLact, NO_BLOC_LACTATION, ViewModel.ITKEnCours)
                End If
            Else
                optLactEfficacite.Init(lvEoliaLact.ItemsSource, CodeEtapeLact, NO_BLOC_LACTATION, ViewModel.ITKEnCours)
            End If

            If Not IsNothing(controleParamFlushingEolia) Then
                If Not EstControleEgal(Of ProduitEolia)(lvEoliaFlushing.ItemsSource, controleParamFlushingEolia) Or Not lvEoliaFlushing.Items.Count = optEfficaciteFlushing.GetItems.Count Then
                    optEfficaciteFlushing.Init(lvEoliaFlushing.ItemsSource, CodeEtapeFlushing, NO_BLOC_FLUSHING, ViewModel.ITKEnCours)
                End If
            Else
                optEfficaciteFlushing.Init(lvEoliaFlushing.ItemsSource, CodeEtapeFlushing, NO_BLOC_FLUSHING, ViewModel.ITKEnCours)
            End If
            'FIN CHARGE : charger produit eolia

            If Not IsNothing(controleTransition) AndAlso Not IsNothing(dgPreparation.ItemsSource) AndAlso Not IsNothing(If(EstBrebisLaitieres, dgLactationBL.ItemsSource, dgLactationBA.ItemsSource)) Then
                If Not EstControleEgal(Of TransitionITK)(listeTransitionITK, controleTransition) Then
                    RemplirTableauLactationBL()
                End If
            Else
                RemplirTableauLactationBL()
            End If
            ChargeNomEleveur()
            RemplirControleResultats()
            AfficherEcran(EtatEcran.ECRAN_RESULTATS)
        End If
    End Sub

    ''' <summary>
    ''' Returns to parametrage without saving or discarding anything. The results grids stay in
    ''' memory for the next Next.
    ''' </summary>
    Private Sub BtnPrecedentClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnPrecedentClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)
    End Sub

    ''' <summary>
    ''' Returns False to keep the window open and True to let it close; BLClosing turns False into a
    ''' cancelled close. With changes pending it asks whether to save. The style flags OkCancel (1)
    ''' and AbortRetryIgnore (2) combine to 3, the YesNoCancel value, and answers are tested as Yes
    ''' = 6 and Cancel = 2. Yes opens the name dialog and keeps the window open; No falls through
    ''' and closes without saving.
    ''' </summary>
    Private Function BtnAbandonneClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not AbandonnerRoadBook Then

            If ModificationApportee() Then
                Dim rep As Integer = FunctionsApplication.MsgBox(Traduire("Voulez-vous enregistrer les changements effectués ? ", False, False, ""), MsgBoxStyle.Question Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.OkCancel, Nothing)
                ' Yes
                If rep = 6 Then
                    BtnSauvegarderClick(sender, New RoutedEventArgs)
                    Return False
                End If
                ' Cancel
                If rep = 2 Then
                    Return False
                End If
            End If

            ' The parent page reloads its ITK list before the window goes, so saved changes appear
            ' there.
            ParentPage.ChargerListeITK()

            ' Si Annuler alors on ferme la fenetre
            If sender.Equals(ucBandeauButtons.btnFermer) Then
                AbandonnerRoadBook = True
                CType(Me.Parent, Window).Close()
                Return True
            End If

            Return True
        Else
            Return True
        End If
    End Function
#End Region

#Region "Gestion DataGrid"
    ''' <summary>
    ''' Double-clicks open the product picker over the disabled results screen. Table number 1
    ''' (preparation) or 2 (lactation) tells UCListeProduitsValider which grid gets the new row.
    ''' </summary>
    Private Sub DgPreparationMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgPreparation.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False
        ucListeProduits.LoadListProduits(1, ViewModel.ITKEnCours, dgPreparation.ItemsSource)
    End Sub

    Private Sub DgLactationBAMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgLactationBA.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False
        ucListeProduits.LoadListProduits(2, ViewModel.ITKEnCours, dgLactationBA.ItemsSource)
    End Sub
    Private Sub DgLactationBLMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgLactationBL.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False
        ucListeProduits.LoadListProduits(2, ViewModel.ITKEnCours, dgLactationBL.ItemsSource)
    End Sub


#End Region

#Region "Gestion Listview"
    ''' <summary>
    ''' A click in an Eolia list opens the chooser with that list and step code, and records the
    ''' block number that UCChoixProduitEoliaValider uses to route the result back.
    ''' </summary>
    Private Sub LvEoliaPreparationMBMouseUp(ByVal sender As Object, _
                                            ByVal e As MouseButtonEventArgs) Handles lvEoliaMB.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucChoixProduitEolia.Init(lvEoliaMB.ItemsSource, Me.CodeEtapeMB)
        ucChoixProduitEolia.noBloc = NO_BLOC_PREPARATION_MB
        UnenabledBorder.Visibility = Windows.Visibility.Visible
        ucChoixProduitEolia.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub LvEoliaLactMouseUp(ByVal sender As Object, _
                                   ByVal e As MouseButtonEventArgs) Handles lvEoliaLact.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ucChoixProduitEolia.Init(lvEoliaLact.ItemsSource, Me.CodeEtapeLact)
        ucChoixProduitEolia.noBloc = NO_BLOC_LACTATION
        UnenabledBorder.Visibility = Windows.Visibility.Visible
        ucChoixProduitEolia.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub LvEoliaFlushingMouseUp(ByVal sender As Object, _
                                       ByVal e As MouseButtonEventArgs) Handles lvEoliaFlushing.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucChoixProduitEolia.Init(lvEoliaFlushing.ItemsSource, Me.CodeEtapeFlushing)
        ucChoixProduitEolia.noBloc = NO_BLOC_FLUSHING
        UnenabledBorder.Visibility = Windows.Visibility.Visible
        ucChoixProduitEolia.Visibility = Windows.Visibility.Visible
    End Sub

#End Region

#Region "Gestion UserControl"
    ''' <summary>
    ''' Closing the chooser discards its selection; only Valider changes a list.
    ''' </summary>
    Private Sub UCChoixProduitEoliaFermer(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ucChoixProduitEolia.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' ItemsSource is cleared before reassignment, so the list view rebinds even if the chooser
    ''' returns the same list instance.
    ''' </summary>
    Private Sub UCChoixProduitEoliaValider(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ucChoixProduitEolia.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        Select Case ucChoixProduitEolia.noBloc
            Case NO_BLOC_PREPARATION_MB
                lvEoliaMB.ItemsSource = Nothing
                lvEoliaMB.ItemsSource = ucChoixProduitEolia.listeResultats
            Case NO_BLOC_LACTATION
                lvEoliaLact.ItemsSource = Nothing
                lvEoliaLact.ItemsSource = ucChoixProduitEolia.listeResultats
            Case NO_BLOC_FLUSHING
                lvEoliaFlushing.ItemsSource = Nothing
                lvEoliaFlushing.ItemsSource = ucChoixProduitEolia.listeResultats
        End Select
    End Sub

    Private Sub UCSasieNomFermer(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ucSasieNom.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucSasieNom.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Saves for the screen currently shown: parametrage saves only its parts, while results saves
    ''' everything.
    ''' </summary>
    Private Sub UCSasieNomValider(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ucSasieNom.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        ucSasieNom.Visibility = Windows.Visibility.Collapsed
        If EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
            EnregistrerParametrage()
        Else
            EnregistrerResultats()
        End If
    End Sub

    ''' <summary>
    ''' Both layouts are re-enabled because the picker can be opened from either screen.
    ''' </summary>
    Private Sub UCListeProduitsFermer(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ucListeProduits.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        LayoutRootParametrage.IsEnabled = True
        LayoutRootResultats.IsEnabled = True
    End Sub

    ''' <summary>
    ''' On parametrage, the picked ITK replaces the current one through Init as a Clone. On results,
    ''' a new row with no quantities is appended to the grid named by NoTableau. Ordre is the
    ''' current row count, so with three rows the new one gets 3. A fresh list is assigned so that
    ''' the grid shows the added row.
    ''' </summary>
    Private Sub UCListeProduitsValider(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ucListeProduits.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        LayoutRootParametrage.IsEnabled = True
        LayoutRootResultats.IsEnabled = True

            Select Case EcranEnCours
                Case EtatEcran.ECRAN_PARAMETRAGE
                    Init(ucListeProduits.resultatITK, State.Clone, ParentPage)

                Case EtatEcran.ECRAN_RESULTATS
                    Select Case ucListeProduits.NoTableau
                        Case 1
                            ' Quantities start empty, to be filled in the grid.
                            Dim newProduitCalculATC As New TableauRation With {.Code_produit = ucListeProduits.resultatProduit.Code_produit,
                                                                .Produit = ucListeProduits.resultatProduit, _
                                                                .Quantite1 = Nothing, .Quantite2 = Nothing, _
                                                                .Quantite3 = Nothing, .Quantite4 = Nothing, _
                                                                .Ordre = dgPreparation.Items.Count}
                            Dim listeProduitSource As New List(Of TableauRation)
                            ' An empty or missing grid source starts a new list instead of going
                            ' through AddNewItem.
                            If Not IsNothing(dgPreparation.ItemsSource) AndAlso dgPreparation.Items.Count > 0 Then
                                listeProduitSource = dgPreparation.ItemsSource
                                dgPreparation.ItemsSource = AddNewItem(Of TableauRation)(listeProduitSource, newProduitCalculATC).ToList
                            Else
                                listeProduitSource.Add(newProduitCalculATC)
                                dgPreparation.ItemsSource = listeProduitSource
                            End If

                        Case 2
                            Dim ordre As Integer
                            If EstBrebisLaitieres Then
                                ordre = dgLactationBL.Items.Count
                            Else
                                ordre = dgLactationBA.Items.Count
                            End If
                            Dim newProduitBL As New TableauRation With {.Code_produit = ucListeProduits.resultatProduit.Code_produit,
                                                                .Produit = ucListeProduits.resultatProduit, _
                                                                .Quantite1 = Nothing, .Quantite2 = Nothing, _
                                                                .Quantite3 = Nothing, .Quantite4 = Nothing, _
                                                                .Ordre = ordre}
                            If EstBrebisLaitieres Then
                                Dim listeProduitSource As New List(Of TableauRation)
                                If Not IsNothing(dgLactationBL.ItemsSource) AndAlso dgLactationBL.Items.Count > 0 Then
                                    listeProduitSource = dgLactationBL.ItemsSource
                                    dgLactationBL.ItemsSource = AddNewItem(Of TableauRation)(listeProduitSource, newProduitBL).ToList
                                Else
                                    listeProduitSource.Add(newProduitBL)
                                    dgLactationBL.ItemsSource = listeProduitSource
                                End If
                            Else
                                Dim listeProduitSource As New List(Of TableauRation)
                                If Not IsNothing(dgLactationBA.ItemsSource) AndAlso dgLactationBA.Items.Count > 0 Then
                                    listeProduitSource = dgLactationBA.ItemsSource
                                    dgLactationBA.ItemsSource = AddNewItem(Of TableauRation)(listeProduitSource, newProduitBL).ToList
                                Else
                                    listeProduitSource.Add(newProduitBL)
                                    dgLactationBA.ItemsSource = listeProduitSource
                                End If
                            End If
                    End Select
            End Select
    End Sub
#End Region

    ''' <summary>
    ''' Logos depend on Code_presentation. Values 1 and 2 load fixed bundled images. Any other value
    ''' looks for the LOGO_SOCIETE file in REP_INI, first as .BMP and then as .jpg, and hides the
    ''' logo when neither is found.
    ''' </summary>
    Private Sub ChargerAffichageSociete()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case GestionInterfaces.ApplicationJalveLio.Code_presentation
            Case 1
                imgCynobex.Source = LoadImageFromFile("/Images/CYNOBEX-nouveau.jpg")
                imgIdeal.Source = LoadImageFromFile("/Images/Logos/IDEAL 02.jpg")
                imgSaphirMB.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                imgCarreSyvatro.Visibility = Windows.Visibility.Collapsed
            Case 2
                imgCynobex.Source = LoadImageFromFile("/Images/SYVATRO.png")
                imgIdeal.Source = LoadImageFromFile("/Images/Logos/PIC_melbevan_system.jpg")
                imgSaphirMB.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                imgCarreSyvatro.Visibility = Windows.Visibility.Visible
            Case Else
                ' Dir returns an empty string when no file matches.
                If Dir(REP_INI & "\" & LOGO_SOCIETE & ".BMP") <> "" Then
                    imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".BMP")
                Else
                    If Dir(REP_INI & "\" & LOGO_SOCIETE & ".jpg") <> "" Then
                        imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".JPG")
                    Else
                        imgCynobex.Visibility = Windows.Visibility.Collapsed
                        imgCarreSyvatro.Visibility = Windows.Visibility.Visible
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs however the host window is closed. Unless this control closed the window itself, the
    ''' same save check as the close button runs, and a False answer cancels the close.
    ''' </summary>
    Private Sub BLClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Win.Closing
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not AbandonnerRoadBook Then
            ' Me is passed as sender, so BtnAbandonneClick does not call Close itself.
            If BtnAbandonneClick(Me, New RoutedEventArgs) = False Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Closing handler only becomes active here, because WithEvents attaches it when Win is
    ''' assigned. The parent is taken to be a Window.
    ''' </summary>
    Private Sub BrebisLaitiereLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Win = Me.Parent
    End Sub

    ''' <summary>
    ''' While an efficiency control shows its comments, the whole page is disabled;
    ''' CacherCommentaires enables it again.
    ''' </summary>
    Private Sub AfficherCommentaires(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPrepMBEfficacite.AfficherCommentaires, optLactEfficacite.AfficherCommentaires, optEfficaciteFlushing.AfficherCommentaires
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.IsEnabled = False
    End Sub

    Private Sub CacherCommentaires(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPrepMBEfficacite.CacherCommentaires, optLactEfficacite.CacherCommentaires, optEfficaciteFlushing.CacherCommentaires
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Delete clears the ration, which through SelectionChanged empties the transition rows and
    ''' shows the warning again.
    ''' </summary>
    Private Sub CbxRationKeyUp(sender As Object, e As Input.KeyEventArgs) Handles cbRationLactationDebut.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If e.Key = Key.Delete Then
            CType(sender, ComboBox).SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' BA shows the BA lactation grid and hides the SEVRAGE text. Every other type gets the BL
    ''' banner, grid and labels.
    ''' </summary>
    Private Sub ChangerTheme()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If ViewModel.ITKEnCours.Code_type_itk = CODE_TYPE_ITK_BA Then
            imgBandeau.Source = LoadImageFromFile("/Images/Logos/BV.jpg")
            dgLactationBL.Visibility = Windows.Visibility.Collapsed
            dgLactationBA.Visibility = Windows.Visibility.Visible
            lblLactation.Text = Traduire("Lactation", False, False, "")
            txtSevrage.Visibility = Windows.Visibility.Collapsed
        Else
            imgBandeau.Source = LoadImageFromFile("/Images/Logos/BL.jpg")
            dgLactationBA.Visibility = Windows.Visibility.Collapsed
            dgLactationBL.Visibility = Windows.Visibility.Visible
            lblLactation.Text = Traduire("Traite", False, False, "")

            lblMB.Text = Traduire("S+1+2", False, False, "")
            lblFinTransition.Text = Traduire("S", False, False, "")
            lblFinTransition1.Text = Traduire("3+4", False, False, "")
            lblFinTransition2.Text = Traduire("Traite", False, False, "")
            txtSevrage.Text = Traduire("SEVRAGE", False, False, "")
            txtSevrage.Visibility = Windows.Visibility.Visible
        End If
    End Sub

#Region "ADDED AREA"

    ''' <summary>
    ''' The only place that sets EcranEnCours. It swaps the two layouts and updates the button bar
    ''' for the new screen.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EcranEnCours = newEcran
        Select Case EcranEnCours
            Case Declarations.EtatEcran.ECRAN_PARAMETRAGE
                LayoutRootParametrage.Visibility = Windows.Visibility.Visible
                LayoutRootResultats.Visibility = Windows.Visibility.Collapsed
            Case Declarations.EtatEcran.ECRAN_RESULTATS
                LayoutRootParametrage.Visibility = Windows.Visibility.Collapsed
                LayoutRootResultats.Visibility = Windows.Visibility.Visible
        End Select
        MiseAJourAffichageBoutonAction()
    End Sub
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, -1, Declarations.Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' Builds one transition row from a ration quantity, in BL or BA mode, tagged with the product
    ''' name.
    ''' </summary>
    Private Sub CreerItemITKBrebis(ByVal item As QuantiteCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim newITKBrebisLaitiere As New ITKBrebisLaitiere
        newITKBrebisLaitiere.Init(item, EstBrebisLaitieres)
        newITKBrebisLaitiere.Tag = item.ProduitX.Nom
        newITKBrebisLaitiere.Visibility = Windows.Visibility.Visible
        stpITKBrebis.Children.Add(newITKBrebisLaitiere)
    End Sub
#End Region

    ''' <summary>
    ''' Every ration change rebuilds the transition rows from that ration's quantities, ordered by
    ''' product name, so edits made to the previous rows are lost. Clearing the ration clears the
    ''' rows. During Init this also runs when ChargeRationsEnregistrees selects the saved ration.
    ''' </summary>
    Private Sub CbRationLactationDebutSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbRationLactationDebut.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerLabelAvertissement()
        If Not IsNothing(cbRationLactationDebut.SelectedItem) Then
            Dim ListeResultats = _
                            (From quanCal In db.QuantiteCalcul _
                             Where quanCal.Code_calcul = CType(Me.cbRationLactationDebut.SelectedItem, Calcul).Code_calcul _
                             And quanCal.Code_user = CODE_TECHNICIEN_BASE _
                             And quanCal.Code_region_user = CODE_REGION_BASE _
                             Select quanCal _
                             Order By quanCal.ProduitX.Nom).ToList

            stpITKBrebis.Children.Clear()
            For Each item In ListeResultats
                CreerItemITKBrebis(item)
            Next

        Else
            stpITKBrebis.Children.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Hands the efficiency items, comments and grids to the ITK in preparation, lactation,
    ''' flushing order, then prints it. The DataGrid controls themselves are passed, and only the
    ''' lactation grid of the current type is included.
    ''' </summary>
    Private Sub BtnImprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ViewModel.ITKEnCours.ListeProduitsEolia = New List(Of List(Of ProduitEoliaITK)) From {optPrepMBEfficacite.GetItems, optLactEfficacite.GetItems, optEfficaciteFlushing.GetItems}
        ViewModel.ITKEnCours.ListeCommentaires = New List(Of String) From {txtPrepCommentaire.Text, txtLactCommentaire.Text, txtFlushingCommentaire.Text}

        ViewModel.ITKEnCours.ListeTableaux = New List(Of DataGrid)
        If EstBrebisLaitieres Then
            ViewModel.ITKEnCours.ListeTableaux.Add(dgPreparation)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgLactationBL)
        Else
            ViewModel.ITKEnCours.ListeTableaux.Add(dgPreparation)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgLactationBA)
        End If

        Dim impresionITK As New ImpressionITK
        impresionITK.SetITK(ViewModel.ITKEnCours)
        impresionITK.Imprimer("", True)

    End Sub
End Class
End Namespace
