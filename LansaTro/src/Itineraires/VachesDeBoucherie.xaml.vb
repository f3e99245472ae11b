' Runs a two-screen WPF page for one itinerary. On the settings screen the user picks up to three
' rations and a product list. On the results screen the user works with a quantity grid, a comment
' and a results product control. Init maps the itinerary type to a production code and a step
' code, loads the lists and, for a saved itinerary, restores its rations and possibly its results.
' Snapshots taken after loading and after each save are compared on close to decide whether to ask
' about saving. A second set of ration copies, taken on Back, lets the next Next rebuild the grid
' only when a ration changed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Data.SqlClient
Imports System.Security.Permissions
Namespace Itineraires
Partial Public Class VachesDeBoucherie
    Inherits Page

#Region "Constantes"
    ''' <summary>
    ''' Production codes. Init picks one from the itinerary type, and it selects the ration lists
    ''' and decides which saved rations get an asterisk.
    ''' </summary>
    Const CODE_PRODUCTION_JB = 20
    Const CODE_PRODUCTION_VB = 22
    Const CODE_PRODUCTION_GB = 24
    Const CODE_PRODUCTION_GP = 52

    Const CODE_ATELIER_BE = 3
    ''' <summary>
    ''' Step codes. Init picks one alongside the production code, and it is passed to most
    ''' product-list, grid and results loads and saves.
    ''' </summary>
    Const CODE_ETAPE_JB = 15

    Const CODE_ETAPE_GB = 16
    Const CODE_ETAPE_VB = 17
    Const CODE_ETAPE_GP = 18
    Const CODE_ETAPE_BR = 19
    ''' <summary>
    ''' Block number handed to the product chooser popup when it is opened from the settings list.
    ''' </summary>
    Const NO_BLOC_BE = 1

    ''' <summary>
    ''' Itinerary type codes matched in Init's Select Case. CODE_TYPE_GP and CODE_TYPE_BR share the
    ''' value 10, so a type of 10 takes the first of those branches, and type 11 is matched by a
    ''' literal.
    ''' </summary>
    Const CODE_TYPE_JB = 7

    Const CODE_TYPE_GB = 8
    Const CODE_TYPE_VB = 9

    Const CODE_TYPE_GP = 10
    Const CODE_TYPE_BR = 10


    ''' <summary>
    ''' Opening mode passed to Init. Any mode other than Modification is saved by inserting a new
    ''' itinerary, so Clone is saved the same way as Creation.
    ''' </summary>
    Public Enum State
        Creation = 0
        Modification = 1
        Clone = 2
    End Enum

#End Region

#Region "Variables globales"

    ''' <summary>
    ''' Host window captured on Loaded. It is declared WithEvents so that VBClosing can intercept
    ''' its Closing event.
    ''' </summary>
    Private WithEvents win As Window
    ''' <summary>
    ''' Set once the close path has been accepted, so that later close requests and the Closing
    ''' handler return at once without prompting.
    ''' </summary>
    Private AbandonnerRoadBook As Boolean = False
    Private nbColumn As Integer
    ''' <summary>
    ''' Which of the two screens is shown. It is set through AfficherEcran, and the save and
    ''' product-list handlers branch on it.
    ''' </summary>
    Private EcranEnCours As EtatEcran

    Public ITKState As State
    Public ParentPage As Param_Eleveur

    ''' <summary>
    ''' Derived from the itinerary type in Init. When the type matches no branch, these keep their
    ''' previous values, which are 0 on a first Init.
    ''' </summary>
    Private codeProduction As Integer
    Private codeEtape As Integer

    ''' <summary>
    ''' Baseline copies of the three selected rations. They are retaken after load and after each
    ''' save and compared by ModificationApportee; Nothing means the combo had no selection.
    ''' </summary>
    Private controleRationsEngraissement1 As Calcul
    Private controleRationsEngraissement2 As Calcul
    Private controleRationsEngraissement3 As Calcul
    ''' <summary>
    ''' Baseline of the grid rows, compared by ModificationApportee.
    ''' </summary>
    Private controleEngraissement As List(Of TableauRation)

    ''' <summary>
    ''' Baselines for the results product control, the comment text and the settings product list.
    ''' </summary>
    Private controleEolia As List(Of ProduitEoliaITK) = New List(Of ProduitEoliaITK)
    Private controleCommentaire As String
    Private controleParamEolia As List(Of ProduitEolia)

    Private ViewModel As New VachesDeBoucherieViewModel

    ''' <summary>
    ''' Ration copies taken only when the user goes Back to the settings screen. BtnSuivantClick
    ''' compares the combos with them to decide whether to rebuild the grid. They stay Nothing until
    ''' the first Back.
    ''' </summary>
    Private controleRationsEngraissementMAJ1 As Calcul
    Private controleRationsEngraissementMAJ2 As Calcul
    Private controleRationsEngraissementMAJ3 As Calcul
    Private controleParamEoliaMAJ As List(Of ProduitEolia) = New List(Of ProduitEolia)
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Starts on the settings screen with all popups and the overlay collapsed. Data is only loaded
    ''' later, by Init.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        GestionApplication.TraduireForm(Me)

        Me.ucBandeauButtons.InitITK()

        LayoutRootResultats.Visibility = Windows.Visibility.Collapsed
        LayoutRootParametrage.Visibility = Windows.Visibility.Visible

        Me.ucListeProduits.VerticalAlignment = System.Windows.VerticalAlignment.Center
        Me.ucListeProduits.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        Me.ucChoixProduitEolia.VerticalAlignment = System.Windows.VerticalAlignment.Center
        Me.ucChoixProduitEolia.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        Me.ucSasieNom.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        Me.ucSasieNom.VerticalAlignment = System.Windows.VerticalAlignment.Center

        Me.ucListeProduits.Visibility = Windows.Visibility.Collapsed
        Me.ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        Me.ucSasieNom.Visibility = Windows.Visibility.Collapsed
        Me.UnenabledBorder.Visibility = Windows.Visibility.Collapsed

        Me.EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE

        Me.AfficherEcran(Me.EcranEnCours)
    End Sub

    ''' <summary>
    ''' Loads the page for an itinerary. The view model must open or clone the itinerary before
    ''' ITKEnCours is written, and the codes must be set before any list is loaded. The ration lists
    ''' must be filled before saved rations are matched against them. Example: type code 8 gives
    ''' production 24 and step 16.
    ''' </summary>
    Public Sub Init(ByVal newType As TypeITK, ByVal newITK As ITK, ByVal newState As State, ByVal pageEleveur As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerAffichageSociete()
        ITKState = newState
        ParentPage = pageEleveur

        ' Clone asks the view model for a copy of the given itinerary instead of opening it.
        If ITKState <> State.Clone Then
            ViewModel.OpenITK(newITK)
        Else
            ViewModel.CloneITK(newITK)
        End If

        Me.ITKState = newState
        Me.ParentPage = pageEleveur

        ' A type code with no branch leaves codeProduction and codeEtape as they were.
        Select Case newType.Code_type_itk
            Case CODE_TYPE_JB
                Me.codeProduction = CODE_PRODUCTION_JB
                Me.codeEtape = CODE_ETAPE_JB
            Case CODE_TYPE_GB
                Me.codeProduction = CODE_PRODUCTION_GB
                Me.codeEtape = CODE_ETAPE_GB
            Case CODE_TYPE_VB
                Me.codeProduction = CODE_PRODUCTION_VB
                Me.codeEtape = CODE_ETAPE_VB
            Case CODE_TYPE_GP
                Me.codeProduction = CODE_PRODUCTION_GP
                Me.codeEtape = CODE_ETAPE_GP
            Case 11
                Me.codeProduction = 26
                Me.codeEtape = CODE_ETAPE_BR
        End Select

        Me.ViewModel.ITKEnCours.Code_type_itk = newType.Code_type_itk
        Me.ViewModel.ITKEnCours.Type_itkX = newType

        ' A new itinerary gets the default product list for the step; otherwise the saved list is
        ' read.
        If Me.ITKState = State.Creation Then
            Me.InitialiserListesEolia()
        Else
            Me.ChargerListesEolia()
        End If

        Me.ChargeListeRation()

        ' Saved rations are matched only after ChargeListeRation has filled the combos.
        If Me.ITKState <> State.Creation Then
            Me.ChargeNomEleveur()
            Me.ChargeRationsEnregistrees()
            Me.ChargerListesEolia()
            ' When results were saved, the page reloads the results control, comments and grid,
            ' takes the results baseline and opens directly on the results screen.
            If Me.ViewModel.EstResultatsSauvegardes() Then
                Me.optEngrEfficaciteRes.Load(Me.ViewModel.ITKEnCours.Code_itk, Me.codeEtape, 1, Me.ViewModel.ITKEnCours)
                Me.ChargeCommentaires()
                Me.ChargeTableaux()
                Me.ChargeNomEleveur()
                Me.RemplirControleResultats()
                Me.AfficherEcran(EtatEcran.ECRAN_RESULTATS)
            End If
        End If

        ' Baselines are taken last, so a freshly loaded page makes ModificationApportee return
        ' False.
        Me.RemplirControleParametrage()
        Me.RemplirControleResultats()

    End Sub


    'Fonction chargement de liste rations 1 & 2
    Private Sub ChargeListeRation()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Combos 1 and 2 get the same ration query, and combo 3 gets the list from
            ' ChargeListeRationFinEngraissement. A failure is logged and leaves the remaining
            ' combos unfilled.
            cbEngraissement1.ItemsSource = Me.ViewModel.ChargeListeRation(Me.codeProduction)
            cbEngraissement2.ItemsSource = Me.ViewModel.ChargeListeRation(Me.codeProduction)
            cbEngraissement3.ItemsSource = Me.ViewModel.ChargeListeRationFinEngraissement(Me.codeProduction)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region

#Region "Gestion des listes Eolia"
    'Fonction chargement de liste des items picker eolia Lact
    Private Sub InitialiserListesEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The result is bound directly to the settings list, which the baselines, the save and
            ' the results step later read back.
            Me.lvEolia.ItemsSource = Me.ViewModel.InitialiserListesEolia(Me.codeEtape)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    Private Sub ChargerListesEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Me.lvEolia.ItemsSource = Me.ViewModel.ChargerListesEolia(Me.codeEtape)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub
#End Region

#Region "Gestion des rations enregistrées"

    ''' <summary>
    ''' Restores each combo's saved ration: combo n gets the CalculITK row with No_ration n for the
    ''' current itinerary and the base technician and region. A ration already in the list is
    ''' selected. A missing one is appended and selected, with its name prefixed by an asterisk when
    ''' its production differs from the page's or it is not archived. Each combo has its own Try, so
    ''' one failure does not stop the others.
    ''' </summary>
    Private Sub ChargeRationsEnregistrees()
        Dim calITKActuel As CalculITK
        Dim ration As Calcul
        Dim i As Integer = 1
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listeCombos() As ComboBox = {cbEngraissement1, cbEngraissement2, cbEngraissement3}

        For Each cbx As ComboBox In listeCombos
            Try
                ' SingleOrDefault yields Nothing when no row exists and throws when several rows
                ' match. The exception is logged and the combo is left unchanged.
                ration = (From calITK In db.CalculITK
                         Where calITK.Code_ITK = ViewModel.ITKEnCours.Code_itk _
                        And calITK.Code_user = CODE_TECHNICIEN_BASE _
                        And calITK.Code_region_user = CODE_REGION_BASE _
                        And calITK.No_ration = i
                         Select calITK.CalculX).SingleOrDefault

                If Not IsNothing(ration) Then
                    Dim found As Boolean = False
                    ' Items are matched by Code_calcul rather than by reference. The loop does not
                    ' stop at a match, so the last matching item stays selected.
                    For Each noRation As Object In cbx.ItemsSource
                        If noRation.Code_calcul = ration.Code_calcul Then
                            found = True
                            cbx.SelectedItem = noRation
                        End If
                    Next

                    If found = False Then
                        ' The asterisk is applied to a new Calcul filled by CopyFrom, not to the
                        ' ration object returned by the query.
                        Dim rationElevage As Calcul = New Calcul
                        rationElevage.CopyFrom(ration)
                        ' Example: on a page with production 22, a saved ration of production 24
                        ' named X is shown as *X.
                        If rationElevage.Code_production <> Me.codeProduction OrElse rationElevage.Archive = False Then
                            rationElevage.Nom = String.Concat("*", rationElevage.Nom)
                        End If

                        ' The combo source is used as a List(Of Calcul). When the combo had no
                        ' source, a new list holds only the saved ration.
                        Dim newListe As List(Of Calcul) = cbx.ItemsSource
                        If IsNothing(newListe) Then : newListe = New List(Of Calcul) : End If
                        newListe.Add(rationElevage)
                        cbx.ItemsSource = newListe
                        cbx.SelectedItem = rationElevage
                    End If

                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            i += 1
        Next
    End Sub

#End Region

#Region "Gestion de commentaires et de tableaux"

    'Fonction chargement commentaires
    Private Sub ChargeCommentaires()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Comments are read under number 1, the same number AjouterCommentaires writes with.
            Me.txtEngrCommentaire.Text = Me.ViewModel.ChargeCommentaires(1)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ChargeTableaux()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The grid's row 0 is treated apart from the others: its Quantite1 to Quantite3 are
            ' saved with the rations, and the remaining rows are saved as product quantities.
            Me.dgEngraissement.ItemsSource = Me.ViewModel.ChargeTableaux(Me.codeEtape)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the three selected rations, any of which may be Nothing, and replaces
    ''' whatever rows the grid showed.
    ''' </summary>
    Private Sub RemplirTableau()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim rationEngraissement1 As Calcul = Me.cbEngraissement1.SelectedItem
            Dim rationEngraissement2 As Calcul = Me.cbEngraissement2.SelectedItem
            Dim rationEngraissement3 As Calcul = Me.cbEngraissement3.SelectedItem

            Me.dgEngraissement.ItemsSource = Me.ViewModel.RemplirTableau(rationEngraissement1, rationEngraissement2, rationEngraissement3)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the comment under number 1, matching ChargeCommentaires. There is no Try here, so a
    ''' failure propagates to the save method that called it.
    ''' </summary>
    Private Sub AjouterCommentaires()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.ViewModel.AjouterCommentaires(Me.txtEngrCommentaire.Text, 1)

    End Sub

#End Region

#Region "Gestion de la base de données"

    ''' <summary>
    ''' Saves the product list of the current screen: the settings list on the settings screen,
    ''' otherwise the results control items. Either list is wrapped as a single block paired with
    ''' the single step code.
    ''' </summary>
    Private Sub AjouterProduitsEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            If Me.EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
                Me.ViewModel.AjouterProduitsEoliaParametrage(New List(Of List(Of ProduitEolia))({Me.lvEolia.ItemsSource}), New List(Of Integer)({Me.codeEtape}))
            Else
                Me.ViewModel.AjouterProduitsEoliaResultats(New List(Of List(Of ProduitEoliaITK))({Me.optEngrEfficaciteRes.GetItems}), New List(Of Integer)({Me.codeEtape}))
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the three selections in combo order, adding Nothing for an empty combo so that
    ''' positions stay aligned with ration numbers 1 to 3, which ChargeRationsEnregistrees reads
    ''' back. Quantities come from Quantite1 to Quantite3 of grid row 0.
    ''' </summary>
    Private Sub AjouterCalculITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim rations As List(Of Calcul) = New List(Of Calcul)
            Dim newRation As Calcul
            For Each ration In {Me.cbEngraissement1.SelectedItem, Me.cbEngraissement2.SelectedItem, Me.cbEngraissement3.SelectedItem}
                newRation = ration
                rations.Add(newRation)
            Next
            If Not IsNothing(Me.dgEngraissement.Items) AndAlso Me.dgEngraissement.Items.Count > 0 Then
                ' Example: if row 0 holds 2.5, Nothing and 4, those values are sent for rations 1,
                ' 2 and 3 in that order. An empty grid sends three Nothing values.
                Me.ViewModel.AjouterCalculITK(rations, New List(Of Nullable(Of Single))({Me.dgEngraissement.Items.Item(0).Quantite1, Me.dgEngraissement.Items.Item(0).Quantite2, Me.dgEngraissement.Items.Item(0).Quantite3}))
            Else
                Me.ViewModel.AjouterCalculITK(rations, New List(Of Nullable(Of Single))({Nothing, Nothing, Nothing}))
            End If
        Catch ex As Exception
            ' After logging, GestionBase.DiscardInsertsAndDeletes is called and the exception is
            ' not rethrown to the save sequence.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Private Sub AjouterQuantiteProduitsITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try

            ' TryCast yields Nothing when the grid source is not a List(Of TableauRation), and
            ' then nothing is saved.
            Dim aRemplirEngraissement As List(Of TableauRation) = TryCast(Me.dgEngraissement.ItemsSource, List(Of TableauRation))
            If Not IsNothing(aRemplirEngraissement) Then
                Dim toolbox As New List(Of TableauRation)
                ' Row 0 is skipped because AjouterCalculITK saves its quantities. Example: a grid
                ' of 4 rows sends rows 1 to 3.
                For i As Integer = 1 To aRemplirEngraissement.Count - 1
                    toolbox.Add(aRemplirEngraissement.Item(i))
                Next
                Me.ViewModel.AjouterQuantiteProduitsITK(toolbox, 1, Me.codeEtape, 3)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Each Modifier method deletes the itinerary's existing records of one kind and then inserts
    ''' the current ones, so an update fully replaces them.
    ''' </summary>
    Private Sub ModifierCommentaires()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.ViewModel.SupprimerCommentaires(Me.ViewModel.ITKEnCours)
        Me.AjouterCommentaires()
    End Sub

    Private Sub ModifierProduitsEolia()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.ViewModel.SupprimerProduitsEolia(Me.ViewModel.ITKEnCours)
        Me.AjouterProduitsEolia()
    End Sub

    Private Sub ModifierCalculITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.ViewModel.SupprimerCalculITK(Me.ViewModel.ITKEnCours)
        Me.AjouterCalculITK()
    End Sub

    Private Sub ModifierQuantiteProduitsITK()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.ViewModel.SupprimerQuantiteProduitsITK(Me.ViewModel.ITKEnCours)
        Me.AjouterQuantiteProduitsITK()
    End Sub

    ''' <summary>
    ''' Appends a row that carries only the product's code; its other fields keep the defaults of a
    ''' new TableauRation.
    ''' </summary>
    Public Sub AjouterProduit(ByVal noTableau As Integer, ByVal produitAjout As Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' When a list is bound, the row is added to a copy of that list, so the grid sees a new
        ' source and shows it. Otherwise it goes into a new list.
        Dim aRemplir = Me.dgEngraissement.ItemsSource
        Dim toolbox As New List(Of TableauRation)
        Dim ligneAjout = New TableauRation
        ligneAjout.Code_produit = produitAjout.Code_produit
        If Not IsNothing(aRemplir) Then
            toolbox = CType(aRemplir, List(Of TableauRation)).ToList()
        End If
        toolbox.Add(ligneAjout)

        Me.dgEngraissement.ItemsSource = toolbox

    End Sub

#End Region

#Region "Controle de sauvagrde"

    ''' <summary>
    ''' Snapshot taken on Back. It copies the settings list into controleParamEoliaMAJ and each
    ''' selected ration into its MAJ field, or sets Nothing for an empty combo.
    ''' </summary>
    Private Sub RemplirControleParametrageMAJ()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.RemplirListeContorle(Of ProduitEolia)(Me.lvEolia.ItemsSource, Me.controleParamEoliaMAJ)

        'maj controle Calcul Engraissement 1
        Me.controleRationsEngraissementMAJ1 = New Calcul
        If Not IsNothing(Me.cbEngraissement1.SelectedItem) Then
            Me.controleRationsEngraissementMAJ1.CopyFrom(Me.cbEngraissement1.SelectedItem)
        Else
            Me.controleRationsEngraissementMAJ1 = Nothing
        End If

        'maj controle Calcul Engraissement 2
        Me.controleRationsEngraissementMAJ2 = New Calcul
        If Not IsNothing(Me.cbEngraissement2.SelectedItem) Then
            Me.controleRationsEngraissementMAJ2.CopyFrom(Me.cbEngraissement2.SelectedItem)
        Else
            Me.controleRationsEngraissementMAJ2 = Nothing
        End If

        'maj controle Calcul Engraissement 3
        Me.controleRationsEngraissementMAJ3 = New Calcul
        If Not IsNothing(Me.cbEngraissement3.SelectedItem) Then
            Me.controleRationsEngraissementMAJ3.CopyFrom(Me.cbEngraissement3.SelectedItem)
        Else
            Me.controleRationsEngraissementMAJ3 = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Fills the baseline fields that ModificationApportee reads. Init calls it after loading, and
    ''' both save methods call it after writing.
    ''' </summary>
    Private Sub RemplirControleParametrage()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.RemplirListeContorle(Of ProduitEolia)(Me.lvEolia.ItemsSource, Me.controleParamEolia)

        'maj controle Calcul Engraissement 1
        Me.controleRationsEngraissement1 = New Calcul
        If Not IsNothing(Me.cbEngraissement1.SelectedItem) Then
            Me.controleRationsEngraissement1.CopyFrom(Me.cbEngraissement1.SelectedItem)
        Else
            Me.controleRationsEngraissement1 = Nothing
        End If

        'maj controle Calcul Engraissement 2
        Me.controleRationsEngraissement2 = New Calcul
        If Not IsNothing(Me.cbEngraissement2.SelectedItem) Then
            Me.controleRationsEngraissement2.CopyFrom(Me.cbEngraissement2.SelectedItem)
        Else
            Me.controleRationsEngraissement2 = Nothing
        End If

        'maj controle Calcul Engraissement 3
        Me.controleRationsEngraissement3 = New Calcul
        If Not IsNothing(Me.cbEngraissement3.SelectedItem) Then
            Me.controleRationsEngraissement3.CopyFrom(Me.cbEngraissement3.SelectedItem)
        Else
            Me.controleRationsEngraissement3 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Baseline for the results screen: the grid rows, the results control's DataContext and the
    ''' comment text.
    ''' </summary>
    Private Sub RemplirControleResultats()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.RemplirListeContorle(Of TableauRation)(Me.dgEngraissement.ItemsSource, Me.controleEngraissement)
        FunctionsApplication.RemplirListeContorle(Of ProduitEoliaITK)(Me.optEngrEfficaciteRes.DataContext, Me.controleEolia)

        Me.controleCommentaire = Me.txtEngrCommentaire.Text

    End Sub

    ''' <summary>
    ''' Checks rations 1 to 3, the settings list, the grid rows, the results products and the
    ''' comment in that order, and returns True at the first difference from the baselines.
    ''' </summary>
    Private Function ModificationApportee() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not FunctionsApplication.EstClassEgal(Me.cbEngraissement1.SelectedItem, Me.controleRationsEngraissement1) Then : Return True
        ElseIf Not FunctionsApplication.EstClassEgal(Me.cbEngraissement2.SelectedItem, Me.controleRationsEngraissement2) Then : Return True
        ElseIf Not FunctionsApplication.EstClassEgal(Me.cbEngraissement3.SelectedItem, Me.controleRationsEngraissement3) Then : Return True
        ElseIf Not FunctionsApplication.EstControleEgal(Of ProduitEolia)(Me.lvEolia.ItemsSource, Me.controleParamEolia) Then : Return True
        ElseIf Not FunctionsApplication.EstControleEgal(Of TableauRation)(Me.dgEngraissement.ItemsSource, Me.controleEngraissement) Then : Return True
        ElseIf Not FunctionsApplication.EstControleEgal(Of ProduitEoliaITK)(Me.optEngrEfficaciteRes.DataContext, Me.controleEolia) Then : Return True
        ElseIf Not Me.controleCommentaire.Equals(Me.txtEngrCommentaire.Text) Then : Return True

        Else : Return False
        End If

    End Function

    ''' <summary>
    ''' Saves only the settings-screen records. Any state other than Modification inserts a new
    ''' itinerary. The state then becomes Modification so that a later save replaces records instead
    ''' of adding them. The baselines are retaken so that closing right away does not prompt.
    ''' </summary>
    Private Sub EnregistrerParametrage()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me.ITKState <> State.Modification Then
            Me.ViewModel.AjouterITK()
            Me.AjouterCalculITK()
            Me.AjouterProduitsEolia()
        Else
            Me.ViewModel.ModifierITK()
            Me.ModifierCalculITK()
            Me.ModifierProduitsEolia()
        End If

        Me.ITKState = State.Modification

        Me.RemplirControleParametrage()
        Me.RemplirControleResultats()
    End Sub

    ''' <summary>
    ''' Saves everything EnregistrerParametrage writes plus the comments and the grid quantities. In
    ''' both branches the itinerary row is handled first, followed by the same record groups in the
    ''' same order.
    ''' </summary>
    Private Sub EnregistrerResultats()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me.ITKState <> State.Modification Then
            Me.ViewModel.AjouterITK()
            Me.AjouterCommentaires()
            Me.AjouterCalculITK()
            Me.AjouterProduitsEolia()
            Me.AjouterQuantiteProduitsITK()
        Else
            Me.ViewModel.ModifierITK()
            Me.ModifierCommentaires()
            Me.ModifierCalculITK()
            Me.ModifierProduitsEolia()
            Me.ModifierQuantiteProduitsITK()
        End If

        Me.ITKState = State.Modification

        Me.RemplirControleParametrage()
        Me.RemplirControleResultats()
    End Sub

    Private Sub ChargeNomEleveur()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.lblNom.Text = Me.ViewModel.ITKEnCours.EleveurX.Nom
    End Sub

#End Region

#Region "Gestion de l'affichage"

    ''' <summary>
    ''' Back takes the MAJ snapshot before switching screens, so the next Next can tell which
    ''' rations changed.
    ''' </summary>
    Private Sub BtnPrecedentClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnPrecedentClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.RemplirControleParametrageMAJ()
        Me.AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)
    End Sub

    ''' <summary>
    ''' The overlay follows the enabled state of the layout. Hidden keeps its layout space, whereas
    ''' the popup close handlers collapse it.
    ''' </summary>
    Private Sub LayoutRootResultatsIsEnabledChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles LayoutRootResultats.IsEnabledChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Me.LayoutRootResultats.IsEnabled Then
            Me.UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Else
            Me.UnenabledBorder.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub LayoutRootParametrageIsEnabledChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles LayoutRootParametrage.IsEnabledChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Me.LayoutRootParametrage.IsEnabled Then
            Me.UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Else
            Me.UnenabledBorder.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' The screen is recorded first so that the button bar update sees the new value. Any other
    ''' value leaves both layouts as they were.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.EcranEnCours = newEcran
        Select Case Me.EcranEnCours
            Case EtatEcran.ECRAN_PARAMETRAGE
                Me.LayoutRootParametrage.Visibility = Windows.Visibility.Visible
                Me.LayoutRootResultats.Visibility = Windows.Visibility.Collapsed

            Case EtatEcran.ECRAN_RESULTATS
                Me.LayoutRootParametrage.Visibility = Windows.Visibility.Collapsed
                Me.LayoutRootResultats.Visibility = Windows.Visibility.Visible

            Case Else
        End Select

        Me.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ucBandeauButtons.MiseAJourAffichageBoutonAction(Me.EcranEnCours, -1, Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' Only opens the name popup. The save itself runs in UCSasieNomValider once the user confirms
    ''' there.
    ''' </summary>
    Private Sub BtnSauvegarderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ucSasieNom.Init(Me.ViewModel.ITKEnCours, Me.ITKState)
        Me.ucSasieNom.Visibility = Windows.Visibility.Visible
        Me.UnenabledBorder.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Returns True when the page may close and False when the user cancels. Yes opens the save
    ''' dialog and returns False so the page stays open, while No falls through without saving.
    ''' </summary>
    Private Function BtnAbandonneClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Dim returnMsgBox As Integer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Once the flag is set, every later call returns True without prompting.
        If Not AbandonnerRoadBook Then
            If Me.ModificationApportee() Then
                returnMsgBox = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les changements effectués ? "),
                                                               MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton1)

                Select Case returnMsgBox
                    Case MsgBoxResult.Yes
                        Me.BtnSauvegarderClick(sender, New System.Windows.RoutedEventArgs)
                        Return False
                    Case MsgBoxResult.Cancel
                        Return False
                End Select
            End If
            ' Reached when nothing changed or the user answered No. The parent's itinerary list is
            ' reloaded before the page closes.
            ParentPage.ChargerListeITK()


            ' The flag is set before Close so that VBClosing, which Close fires, returns without
            ' calling this function again. When VBClosing calls this function the sender is the
            ' page, so the window is not closed twice and True lets the close go on.
            If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
                AbandonnerRoadBook = True
                Dim fenetre = CType(Me.Parent, Window)
                fenetre.Close()
                Return True
            Else
                Return True
            End If

        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' On the settings screen the product list is loaded with itineraries, and its Valider handler
    ''' then reloads the chosen one into this page as a clone.
    ''' </summary>
    Private Sub BtnCreerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ucListeProduits.Visibility = Windows.Visibility.Visible
        Me.LayoutRootParametrage.IsEnabled = False
        Me.ucListeProduits.LoadListITK(Me.ViewModel.ITKEnCours)
    End Sub

    ''' <summary>
    ''' Moves to the results screen and refreshes only what changed. The results control is
    ''' reinitialised when there is no settings baseline, when the settings list differs from it, or
    ''' when the item counts differ. The grid is rebuilt when no Back snapshot exists, when the grid
    ''' has no source, or once for each ration that differs from its Back snapshot.
    ''' </summary>
    Private Sub BtnSuivantClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(Me.controleParamEolia) Then
            If Not FunctionsApplication.EstControleEgal(Of ProduitEolia)(Me.lvEolia.ItemsSource, Me.controleParamEolia) _
                Or Not (lvEolia.Items.Count = Me.optEngrEfficaciteRes.GetItems.Count) Then
                Me.optEngrEfficaciteRes.Init(Me.lvEolia.ItemsSource, Me.codeEtape, 1, Me.ViewModel.ITKEnCours)
            End If
        Else
            Me.optEngrEfficaciteRes.Init(Me.lvEolia.ItemsSource, Me.codeEtape, 1, Me.ViewModel.ITKEnCours)
        End If

        ' Example: on the first Next after loading, all MAJ fields are Nothing, so the grid is
        ' rebuilt once. After Back, with only combo 2 changed, one rebuild runs.
        If Not IsNothing(Me.controleRationsEngraissementMAJ1) Or Not IsNothing(Me.controleRationsEngraissementMAJ2) Or Not IsNothing(Me.controleRationsEngraissementMAJ3) Then

            If Not IsNothing(Me.dgEngraissement.ItemsSource) Then
                If Not FunctionsApplication.EstClassEgal(Me.cbEngraissement1.SelectedItem, Me.controleRationsEngraissementMAJ1) Then : Me.RemplirTableau()
                End If

                If Not FunctionsApplication.EstClassEgal(Me.cbEngraissement2.SelectedItem, Me.controleRationsEngraissementMAJ2) Then : Me.RemplirTableau()
                End If

                If Not FunctionsApplication.EstClassEgal(Me.cbEngraissement3.SelectedItem, Me.controleRationsEngraissementMAJ3) Then : Me.RemplirTableau()
                End If
            Else
                Me.RemplirTableau()
            End If
        Else
            Me.RemplirTableau()
        End If

        ' The results baseline is retaken after any rebuild, so ModificationApportee compares
        ' against the grid as it is now shown.
        Me.ChargeNomEleveur()
        Me.RemplirControleResultats()
        Me.AfficherEcran(EtatEcran.ECRAN_RESULTATS)
    End Sub

#End Region


#Region "Les datagrid"

    ' On charge le composant Datagrid avec ses valeurs 
    'Charge le datagrid avec le choix du produit et la dose

    Private Sub DgEngraissementKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles dgEngraissement.KeyUp
        ' Delete removes the selected row by building a new list from copies of the other rows;
        ' row 0 cannot be deleted. Rows are compared with FunctionsApplication.IsEquals, so every
        ' row it reports equal to the selection is dropped as well.
        Dim toolbox As List(Of TableauRation)
        Dim rationTempo As TableauRation
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If e.Key = Key.Delete AndAlso dgEngraissement.Items.Count > 0 Then
            If Not FunctionsApplication.IsEquals(dgEngraissement.SelectedItem, dgEngraissement.Items.Item(0)) Then
                toolbox = New List(Of TableauRation)
                For i As Integer = 0 To dgEngraissement.Items.Count - 1
                    If Not FunctionsApplication.IsEquals(dgEngraissement.Items.Item(i), dgEngraissement.SelectedItem) Then
                        rationTempo = New TableauRation
                        rationTempo.CopyFrom(dgEngraissement.Items.Item(i))
                        toolbox.Add(rationTempo)
                    End If
                Next
                dgEngraissement.ItemsSource = Nothing
                dgEngraissement.ItemsSource = toolbox
            End If
        End If

    End Sub

    ''' <summary>
    ''' A double-click opens the product list for table 1 and disables the results layout until
    ''' UCListeProduitsFermer or UCListeProduitsValider enables it again.
    ''' </summary>
    Private Sub DgEngraissementMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgEngraissement.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ucListeProduits.Visibility = Windows.Visibility.Visible
        Me.LayoutRootResultats.IsEnabled = False

        Me.ucListeProduits.LoadListProduits(1, Me.ViewModel.ITKEnCours, Me.dgEngraissement.ItemsSource)
    End Sub

#End Region

#Region "Choix produit eolia"
    ''' <summary>
    ''' Any mouse-up on the settings list opens the chooser popup over the overlay, seeded with the
    ''' current list and step code.
    ''' </summary>
    Private Sub LvEoliaLactMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvEolia.MouseUp
        ucChoixProduitEolia.Init(Me.lvEolia.ItemsSource, Me.codeEtape)
        ucChoixProduitEolia.noBloc = NO_BLOC_BE
        Me.UnenabledBorder.Visibility = Windows.Visibility.Visible
        Me.ucChoixProduitEolia.Visibility = Visibility.Visible
    End Sub

    Private Sub UCChoixProduitEoliaFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucChoixProduitEolia.Fermer

        Me.ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        Me.UnenabledBorder.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' On confirm, listeResultats replaces the settings list. The source is cleared first so the
    ''' list rebinds even if the same instance comes back.
    ''' </summary>
    Private Sub UCChoixProduitEoliaValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucChoixProduitEolia.Valider

        Me.ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        Me.UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        Me.lvEolia.ItemsSource = Nothing
        Me.lvEolia.ItemsSource = Me.ucChoixProduitEolia.listeResultats

    End Sub

#End Region

#Region "Sauvegarde data"

    Private Sub UCSasieNomFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucSasieNom.Fermer
        Me.ucSasieNom.Visibility = Windows.Visibility.Collapsed
        Me.UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The current screen decides whether only the settings records or all the records are saved.
    ''' </summary>
    Private Sub UCSasieNomValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucSasieNom.Valider
        Me.UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        Me.ucSasieNom.Visibility = Windows.Visibility.Collapsed
        If Me.EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
            Me.EnregistrerParametrage()
        Else
            Me.EnregistrerResultats()
        End If
    End Sub

#End Region

#Region "Choix produit"
    ''' <summary>
    ''' Both layouts are enabled again, because either one may have been disabled when the list was
    ''' opened.
    ''' </summary>
    Private Sub UCListeProduitsFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucListeProduits.Fermer
        Me.ucListeProduits.Visibility = Windows.Visibility.Collapsed
        Me.LayoutRootParametrage.IsEnabled = True
        Me.LayoutRootResultats.IsEnabled = True
    End Sub

    ''' <summary>
    ''' On the settings screen, the chosen itinerary is reloaded through Init as a clone, which
    ''' replaces the lists, the rations and the state. Otherwise the chosen product is appended to
    ''' grid 1 as a row with empty quantities. A non-empty grid gets a new list from AddNewItem, and
    ''' an empty grid gets a fresh list holding just that row. Other table numbers add nothing.
    ''' </summary>
    Private Sub UCListeProduitsValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucListeProduits.Valider
        Me.ucListeProduits.Visibility = Windows.Visibility.Collapsed
        Me.LayoutRootParametrage.IsEnabled = True

        Select Case Me.EcranEnCours
            Case EtatEcran.ECRAN_PARAMETRAGE
                Init(Me.ucListeProduits.resultatITK.Type_itkX, Me.ucListeProduits.resultatITK, State.Clone, Me.ParentPage)
            Case Else
                Dim ligneAjout As New TableauRation With {.Code_produit = Me.ucListeProduits.resultatProduit.Code_produit, _
                                                          .Produit = Me.ucListeProduits.resultatProduit, _
                                                          .Quantite1 = Nothing, _
                                                          .Quantite2 = Nothing, _
                                                          .Quantite3 = Nothing, _
                                                          .Quantite4 = Nothing, _
                                                          .Quantite5 = Nothing, _
                                                          .Quantite6 = Nothing, _
                                                          .Quantite7 = Nothing}
                Select Case Me.ucListeProduits.NoTableau
                    Case 1
                        Dim aRemplir As New List(Of TableauRation)
                        If Not IsNothing(Me.dgEngraissement.ItemsSource) AndAlso Me.dgEngraissement.Items.Count > 0 Then
                            aRemplir = Me.dgEngraissement.ItemsSource
                            Me.dgEngraissement.ItemsSource = FunctionsApplication.AddNewItem(Of TableauRation)(aRemplir, ligneAjout).ToList
                        Else
                            aRemplir.Add(ligneAjout)
                            Me.dgEngraissement.ItemsSource = aRemplir
                        End If
                End Select
        End Select

        Me.LayoutRootResultats.IsEnabled = True
    End Sub

#End Region

#Region "Déclaration des comboBox"
    'ComboBox qui est utilisé dans la liste ration 
    ' On autorise la suppression d'elements dans les combobox par la touche delete 
    Private Sub CbxRationKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cbEngraissement1.KeyUp, cbEngraissement2.KeyUp, cbEngraissement3.KeyUp

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If e.Key = Key.Delete Then
            CType(sender, ComboBox).SelectedItem = Nothing
        End If

    End Sub


#End Region

#Region "Show commentaires"
    Private Sub AfficherCommentaires(ByVal sender As Object, ByVal e As EventArgs) Handles optEngrEfficaciteRes.AfficherCommentaires
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The whole page is disabled while the results control shows its comments and enabled
        ' again when it hides them.
        Me.IsEnabled = False

    End Sub

    Private Sub CacherCommentaires(ByVal sender As Object, ByVal e As EventArgs) Handles optEngrEfficaciteRes.CacherCommentaires
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.IsEnabled = True

    End Sub

#End Region

    ''' <summary>
    ''' Any close of the window runs the close prompt. A False result cancels the close and the page
    ''' stays open, for example after Cancel.
    ''' </summary>
    Private Sub VBClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles win.Closing
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not AbandonnerRoadBook Then
            If Not BtnAbandonneClick(Me, New System.Windows.RoutedEventArgs) Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The parent is cast to Window, so the Closing handler can only attach when the page is hosted
    ''' directly in a window.
    ''' </summary>
    Private Sub VacheDeBoucherieLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        win = CType(Me.Parent, Window)
    End Sub
    ''' <summary>
    ''' Chooses the logos by Code_presentation: values 1 and 2 load fixed images. Any other value
    ''' looks in REP_INI for the file named LOGO_SOCIETE, trying .BMP and then .jpg, and hides the
    ''' main logo when neither exists, since Dir returns an empty string for no match.
    ''' </summary>
    Private Sub ChargerAffichageSociete()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Select Case GestionInterfaces.ApplicationJalveLio.Code_presentation
            Case 1
                imgCynobex.Source = FunctionsApplication.LoadImageFromFile("/Images/CYNOBEX-nouveau.jpg")
                imgIdeal.Source = FunctionsApplication.LoadImageFromFile("/Images/Logos/IDEAL 02.jpg")
                imgSaphirLact.Source = FunctionsApplication.LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                imgCarreSyvatro.Visibility = Windows.Visibility.Collapsed
            Case 2
                imgCynobex.Source = FunctionsApplication.LoadImageFromFile("/Images/SYVATRO.png")
                imgIdeal.Source = FunctionsApplication.LoadImageFromFile("/Images/Logos/PIC_melbevan_system.jpg")
                imgSaphirLact.Source = FunctionsApplication.LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                imgCarreSyvatro.Visibility = Windows.Visibility.Visible
            Case Else
                If Dir(REP_INI & "\" & LOGO_SOCIETE & ".BMP") <> "" Then
                    imgCynobex.Source = FunctionsApplication.LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".BMP")
                ElseIf Dir(REP_INI & "\" & LOGO_SOCIETE & ".jpg") <> "" Then
                    imgCynobex.Source = FunctionsApplication.LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".JPG")
                Else
                    imgCynobex.Visibility = Windows.Visibility.Collapsed
                    imgCarreSyvatro.Visibility = Windows.Visibility.Visible
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Fills the itinerary's print lists with this page's single block (results products, comment
    ''' and grid) before handing the itinerary to ImpressionITK.
    ''' </summary>
    Private Sub BtnImprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ViewModel.ITKEnCours.ListeProduitsEolia = New List(Of List(Of ProduitEoliaITK))
        Me.ViewModel.ITKEnCours.ListeProduitsEolia.Add(Me.optEngrEfficaciteRes.GetItems)

        Me.ViewModel.ITKEnCours.ListeCommentaires = New List(Of String)
        Me.ViewModel.ITKEnCours.ListeCommentaires.Add(Me.txtEngrCommentaire.Text)

        Me.ViewModel.ITKEnCours.ListeTableaux = New List(Of DataGrid)
        Me.ViewModel.ITKEnCours.ListeTableaux.Add(Me.dgEngraissement)

        Dim toPrint As New ImpressionITK
        toPrint.SetITK(Me.ViewModel.ITKEnCours)
        toPrint.Imprimer("", True)

    End Sub

    ''' <summary>
    ''' Each copy button calls CopierRation with the combos in the order its name gives; this one
    ''' passes combo 2 and then combo 1.
    ''' </summary>
    Private Sub Btn2To1Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn2To1.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.CopierRation(Me.cbEngraissement2, Me.cbEngraissement1)
    End Sub

    Private Sub Btn1To2Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn1To2.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.CopierRation(Me.cbEngraissement1, Me.cbEngraissement2)
    End Sub

    Private Sub Btn3To2Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn3To2.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.CopierRation(Me.cbEngraissement3, Me.cbEngraissement2)
    End Sub

    Private Sub Btn2To3Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn2To3.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        FunctionsApplication.CopierRation(Me.cbEngraissement2, Me.cbEngraissement3)
    End Sub

End Class
End Namespace
