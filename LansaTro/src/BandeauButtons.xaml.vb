''' <summary>
''' A WPF button band whose fixed set of buttons is driven by whichever ButtonsView object is
''' current, swapped in by the InitXxx methods. Each InitXxx creates a fresh view of one kind and
''' calls Init, which translates the control, makes that view the DataContext and asks it to refresh
''' the action buttons. The Afficher/Cacher, Activer/Desactiver and MiseAJour methods only forward
''' to the current view, so an InitXxx call must come first or they fail on a Nothing view. Each
''' button click is re-raised as a public event, letting the hosting screen react without touching
''' the buttons. A few properties and AfficherBtnImport act on the buttons themselves rather than on
''' the view.
''' </summary>
Public Class BandeauButtons

    ''' <summary>
    ''' Like each InitXxx, this discards the current view together with any visibility or state set
    ''' on it, since a new instance is created. The Init call that follows is what attaches the new
    ''' view and runs its first refresh.
    ''' </summary>
    Public Sub InitParametrage()
        Me.ButtonsView = New ParametrageButtonsView
        Me.Init()
    End Sub

    ''' <summary>
    ''' Differs from InitParametrage only in passing the location to the ParametrageButtonsView
    ''' constructor; what the view does with that location is decided in that class.
    ''' </summary>
    Public Sub InitParametrageNutriments(ByVal location As Declarations.Location)
        ButtonsView = New ParametrageButtonsView(location)
        Init()
    End Sub

    ''' <summary>
    ''' Uses the Me-less form, but it sets the same private field as the Me.ButtonsView assignments
    ''' in the other InitXxx methods.
    ''' </summary>
    Public Sub InitCalcul()
        ButtonsView = New CalculRationView
        Init()
    End Sub

    Public Sub InitTechnicien()
        ButtonsView = New TechnicienButtonsView
        Init()
    End Sub

    Public Sub InitFermer()
        Me.ButtonsView = New ExitOnlyView
        Init()
    End Sub
    Public Sub InitComparaison()
        Me.ButtonsView = New ComparaisonButtonsView
        Init()
    End Sub

    Public Sub InitValiderFermer()
        Me.ButtonsView = New ValiderFermerButtonsView
        Init()
    End Sub

    ''' <summary>
    ''' Friend, unlike the other InitXxx methods, so only code in the same assembly can switch the
    ''' band to this view.
    ''' </summary>
    Friend Sub InitValiderOnly()
        Me.ButtonsView = New ValiderOnlyView
        Init()
    End Sub

    Public Sub InitValiderAjoutEvremex()
        Me.ButtonsView = New ButtonsAjoutEvremex
        Init()
    End Sub
    Public Sub InitValiderTransfertEleveur()
        Me.ButtonsView = New TransfertEleveurButtonsView
        Init()
    End Sub

    Public Sub InitValiderTransfertProduit()
        Me.ButtonsView = New TransfertProduitButtonsView
        Init()
    End Sub

    ''' <summary>
    ''' The view type is the only difference between InitXxx methods; the Init call after each
    ''' assignment is what makes the choice take effect.
    ''' </summary>
    Public Sub InitITK()
        ButtonsView = New ITKButtonsView
        Init()
    End Sub

    Public Sub InitEleveur()
        ButtonsView = New EleveurButtonsView
        Init()
    End Sub

    ''' <summary>
    ''' Only relays to whichever view the last InitXxx installed; the effect on the buttons is
    ''' decided inside that view.
    ''' </summary>
    Public Sub RationAlternativeActive()
        Me.ButtonsView.RationAlternativeActive()
    End Sub

    Public Sub RationAlternativeDesactive()
        Me.ButtonsView.RationAlternativeDesactive()
    End Sub

    ''' <summary>
    ''' The Afficher/Cacher methods below set a Visibility property on the current view, not on a
    ''' button, so their effect lasts only until the next InitXxx replaces the view. In WPF,
    ''' Collapsed differs from Hidden in that the element takes no layout space.
    ''' </summary>
    Public Sub AfficherBtnImprimer()
        Me.ButtonsView.AfficheBtnImprimer = Visibility.Visible
    End Sub

    Public Sub AfficherBtnModifier()
        Me.ButtonsView.AfficheBtnModifier = Visibility.Visible
    End Sub

    Public Sub CacherBtnModifier()
        Me.ButtonsView.AfficheBtnModifier = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnArchiver()
        Me.ButtonsView.AfficheBtnArchiver = Visibility.Visible
    End Sub

    Public Sub CacherBtnArchiver()
        Me.ButtonsView.AfficheBtnArchiver = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnSupprimer()
        Me.ButtonsView.AfficheBtnSupprimer = Visibility.Visible
    End Sub

    Public Sub CacherBtnSupprimer()
        Me.ButtonsView.AfficheBtnSupprimer = Visibility.Collapsed
    End Sub

    Public Sub CacherBtnRecuperer()
        Me.ButtonsView.AfficheBtnRecuperer = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnRecuperer()
        Me.ButtonsView.AfficheBtnRecuperer = Visibility.Visible
    End Sub

    Public Sub AfficherBtnFermer()
        Me.ButtonsView.AfficheBtnFermer = Visibility.Visible
    End Sub

    Public Sub CacherBtnFermer()
        Me.ButtonsView.AfficheBtnFermer = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnAfficheFiche()
        Me.ButtonsView.AfficheBtnAfficherFiche = Visibility.Visible
    End Sub

    Public Sub CacherBtnAfficheFiche()
        Me.ButtonsView.AfficheBtnAfficherFiche = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Overridable, unlike its neighbours, so a derived band can change how the calculate button is
    ''' shown, and callers going through the base type still reach the override.
    ''' </summary>
    Public Overridable Sub AfficherBtnCalculer()
        Me.ButtonsView.AfficheBtnCalculer = Visibility.Visible
    End Sub

    Public Overridable Sub CacherBtnCalculer()
        Me.ButtonsView.AfficheBtnCalculer = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnAjouterProduit()
        Me.ButtonsView.AfficheBtnAjouterProduit = Visibility.Visible
    End Sub

    Public Sub CacherBtnAjouterProduit()
        Me.ButtonsView.AfficheBtnAjouterProduit = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Each Cacher partner sets the same view property to Collapsed, so calling Afficher then
    ''' Cacher leaves the button hidden; the last call wins.
    ''' </summary>
    Public Sub AfficherBtnLibra()
        Me.ButtonsView.AfficheBtnLibra = Visibility.Visible
    End Sub

    Public Sub CacherBtnLibra()
        Me.ButtonsView.AfficheBtnLibra = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnCopierDepuis()
        Me.ButtonsView.AfficheBtnCopierDepuis = Visibility.Visible
    End Sub

    Public Sub CacherBtnCopierDepuis()
        Me.ButtonsView.AfficheBtnCopierDepuis = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnExport()
        Me.ButtonsView.AfficheBtnExport = Visibility.Visible
    End Sub

    Public Sub CacherBtnExport()
        Me.ButtonsView.AfficheBtnExport = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnMineralCarte()
        Me.ButtonsView.AfficheBtnMineralCarte = Visibility.Visible
    End Sub

    Public Sub AfficherBtnAfficheListe()
        Me.ButtonsView.AfficheBtnAfficherListe = Visibility.Visible
    End Sub

    Public Sub CacherBtnAfficheListe()
        Me.ButtonsView.AfficheBtnAfficherListe = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Pairs with AfficherBtnImprimer; both write AfficheBtnImprimer on the view. This is separate
    ''' from PrintVisibility below, which writes btnImprimer directly.
    ''' </summary>
    Public Sub CacherBtnImprimer()
        Me.ButtonsView.AfficheBtnImprimer = Visibility.Collapsed
    End Sub
    Public Sub AfficherBtnModeleImpression()
        Me.ButtonsView.AfficheBtnModeleImpression = Visibility.Visible
    End Sub

    Public Sub CacherBtnModeleImpression()
        Me.ButtonsView.AfficheBtnModeleImpression = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Hands the whole Modele to the view, which decides from it what AfficherEtape9 shows; nothing
    ''' on this control is set here.
    ''' </summary>
    Public Sub AfficherEtape9(ByVal modele As Modele)
        Me.ButtonsView.AfficherEtape9(modele)
    End Sub

    ''' <summary>
    ''' Writes the same kind of view property as the other Cacher methods.
    ''' </summary>
    Public Sub CacherBtnBasculePMS()
        Me.ButtonsView.AfficheBtnBasculePMS = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnCopier()
        Me.ButtonsView.AfficheBtnCopie = Visibility.Visible
    End Sub

    Public Sub CacherBtnCopier()
        Me.ButtonsView.AfficheBtnCopie = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnPermutation()
        Me.ButtonsView.AfficheBtnPermutation = Visibility.Visible
    End Sub

    Public Sub CacherBtnPermutation()
        Me.ButtonsView.AfficheBtnPermutation = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnValider()
        Me.ButtonsView.AfficheBtnValider = Visibility.Visible
    End Sub

    Public Sub CacherBtnValider()
        Me.ButtonsView.AfficheBtnValider = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnAjouterNutriment()
        Me.ButtonsView.AfficheBtnAjouterNutriment = Visibility.Visible
    End Sub

    Public Sub CacherBtnAjouterNutriment()
        Me.ButtonsView.AfficheBtnAjouterNutriment = Visibility.Collapsed
    End Sub

    Public Sub AfficherBtnMiseAAjour()
        Me.ButtonsView.AfficheBtnMiseAJour = Visibility.Visible
    End Sub

    Public Sub CacherBtnMiseAAjour()
        Me.ButtonsView.AfficheBtnMiseAJour = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Overload for the ration screens. The step number is a Single and is passed on unchanged to
    ''' the view's overload with the same parameter list.
    ''' </summary>
    Public Sub MiseAJourAffichageBoutonAction(ByVal noEtape As Single, ByVal newRation As Ration, ByVal compositionAffiche As Boolean)
        Me.ButtonsView.MiseAJourAffichageBoutonAction(noEtape, newRation, compositionAffiche)

    End Sub

    ''' <summary>
    ''' When location is omitted the view receives Declarations.Location.MONDIAL, so a caller that
    ''' needs another location must pass it explicitly.
    ''' </summary>
    Public Sub MiseAJourAffichageBoutonAction(ByVal ecran As Declarations.EtatEcran, ByVal selectedIndex As Integer, Optional ByVal location As Declarations.Location = Declarations.Location.MONDIAL)
        Me.ButtonsView.MiseAJourAffichageBoutonAction(ecran, selectedIndex, location)
    End Sub

    ''' <summary>
    ''' All eight arguments go straight to the view's matching overload without any check here, so a
    ''' Nothing ecranEleveur or itemSource reaches the view as is.
    ''' </summary>
    Public Sub MiseAJourAffichageBoutonAction(ByVal ecran As Declarations.EtatEcran, ByVal selectedIndex As Integer, ByVal action As Declarations.EtatEcran, ByVal ecranEleveur As EcranEleveur, ByVal itemSource As System.Collections.IList, ByVal transfertBase As Boolean, ByVal afficheGraphes As Boolean, ByVal eleveurCommun As Boolean)
        Me.ButtonsView.MiseAJourAffichageBoutonAction(ecran, selectedIndex, action, ecranEleveur, itemSource, transfertBase, afficheGraphes, eleveurCommun)
    End Sub

    ''' <summary>
    ''' Parameterless refresh, also run by Init after each view change; the view recomputes button
    ''' states from what it already holds.
    ''' </summary>
    Public Sub MiseAJourAffichageBoutonAction()
        Me.ButtonsView.MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Delegates to a view method rather than setting properties here, so which buttons count as
    ''' action buttons is defined by the current view.
    ''' </summary>
    Public Sub CacherTousLesBoutonsAction()
        Me.ButtonsView.CacherTousLesBoutonsAction()
    End Sub

    ''' <summary>
    ''' Save-button visibility goes through view methods, not a property setter as for most other
    ''' buttons, so what changes is decided in the view.
    ''' </summary>
    Public Sub AfficherBtnEnregistrer()
        Me.ButtonsView.AfficherBtnEnregistrer()
    End Sub

    Public Sub CacherBtnEnregistrer()
        Me.ButtonsView.CacherBtnEnregistrer()
    End Sub

    ''' <summary>
    ''' EtatBtnValider.EstActive is a separate setting from AfficheBtnValider, so activating the
    ''' validate button does not show it, and showing it does not activate it.
    ''' </summary>
    Public Sub ActiverBtnValider()
        Me.ButtonsView.EtatBtnValider.EstActive = True
    End Sub

    ''' <summary>
    ''' Writes into the EtatBtnValider object held by the view; a new InitXxx brings a new view, so
    ''' this setting does not carry over.
    ''' </summary>
    Public Sub DesactiverBtnValider()
        Me.ButtonsView.EtatBtnValider.EstActive = False
    End Sub

    Public Sub ActiverBtnModifier()
        Me.ButtonsView.EtatBtnModifier.EstActive = True
    End Sub

    Public Sub DesactiverBtnModifier()
        Me.ButtonsView.EtatBtnModifier.EstActive = False
    End Sub

    ''' <summary>
    ''' Friend like InitValiderOnly, so only code in the same assembly can call it.
    ''' </summary>
    Friend Sub AfficherBtnInfo()
        Me.ButtonsView.AfficherBtnInfo()
    End Sub

    ''' <summary>
    ''' Each handler below re-raises its button's Click as the matching public event, passing the
    ''' button field as sender and the RoutedEventArgs unchanged. RaiseEvent does nothing when no
    ''' handler is attached.
    ''' </summary>
    Private Sub btnFermer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFermer.Click
        RaiseEvent BtnFermerClick(btnFermer, e)
    End Sub

    Private Sub btnSuivant_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSuivant.Click
        RaiseEvent BtnSuivantClick(btnSuivant, e)
    End Sub
    Private Sub btnValider_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnValider.Click
        RaiseEvent BtnValiderClick(Me.btnValider, e)
    End Sub

    Private Sub btnPrecedent_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrecedent.Click
        RaiseEvent BtnPrecedentClick(btnPrecedent, e)
    End Sub

    ''' <summary>
    ''' The Me. prefix is only a style difference; btnModifier here is the same field as in the
    ''' Handles clause.
    ''' </summary>
    Private Sub btnModifier_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnModifier.Click
        RaiseEvent BtnModifierClick(Me.btnModifier, e)
    End Sub

    Private Sub btnAjouterProduit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAjouterProduit.Click
        RaiseEvent BtnAjouterProduitClick(btnAjouterProduit, e)
    End Sub

    Private Sub btnModeleImpression_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnModeleImpression.Click
        RaiseEvent BtnModeleImpressionClick(btnModeleImpression, e)
    End Sub

    Private Sub btnEnregistrer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEnregistrer.Click
        RaiseEvent BtnEnregistrerClick(btnEnregistrer, e)
    End Sub

    Private Sub btnImprimer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnImprimer.Click
        RaiseEvent BtnImprimerClick(btnImprimer, e)
    End Sub

    Private Sub btnImprimerEtape4_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnImprimerEtape4.Click
        RaiseEvent BtnImprimerEtape4Click(btnImprimerEtape4, e)
    End Sub

    Private Sub btnBasculePMS_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBasculePMS.Click
        RaiseEvent BtnBasculePMSClick(btnBasculePMS, e)
    End Sub

    Private Sub btnExtractionMelange_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExtractionMelange.Click
        RaiseEvent BtnExtractionMelangeClick(btnExtractionMelange, e)
    End Sub

    Private Sub btnMelangeCarte_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMelangeCarte.Click
        RaiseEvent BtnMelangeCarteClick(btnMelangeCarte, e)
    End Sub

    ''' <summary>
    ''' Same relay pattern: the screen handles the alternative-ration click, while the view's own
    ''' state changes only through RationAlternativeActive and RationAlternativeDesactive.
    ''' </summary>
    Private Sub btnRationAlternative_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRationAlternative.Click
        RaiseEvent BtnRationAlternativeClick(Me.btnRationAlternative, e)
    End Sub

    Private Sub btnBilanRationnement_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBilanRationnement.Click
        RaiseEvent BtnBilanRationnementClick(btnBilanRationnement, e)
    End Sub

    Private Sub btnPlanRationnement_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPlanRationnement.Click
        RaiseEvent BtnPlanRationnementClick(btnPlanRationnement, e)
    End Sub

    Private Sub btnExcel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExcel.Click
        RaiseEvent BtnExcelClick(btnExcel, e)
    End Sub

    Private Sub btnComparaison_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnComparaison.Click
        RaiseEvent BtnComparaisonClick(btnComparaison, e)
    End Sub

    Private Sub btnAfficherFiche_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAfficherFiche.Click
        RaiseEvent BtnAfficherFicheClick(btnAfficherFiche, e)
    End Sub

    Private Sub btnAfficherListe_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAfficherListe.Click
        RaiseEvent BtnAfficherListeClick(btnAfficherListe, e)
    End Sub

    Private Sub btnSupprimer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSupprimer.Click
        RaiseEvent BtnSupprimerClick(btnSupprimer, e)
    End Sub

    Private Sub btnPermutation_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPermutation.Click
        RaiseEvent BtnPermutationClick(btnPermutation, e)
    End Sub

    Private Sub btnRecuperer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRecuperer.Click
        RaiseEvent BtnRecupererClick(btnRecuperer, e)
    End Sub

    Private Sub btnArchiver_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnArchiver.Click
        RaiseEvent BtnArchiverClick(btnArchiver, e)
    End Sub

    Private Sub btnInformation_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnInformation.Click
        RaiseEvent BtnInformationClick(btnInformation, e)
    End Sub

    Private Sub btnEmail_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEmail.Click
        RaiseEvent BtnEmailClick(btnEmail, e)
    End Sub

    Private Sub btnPdf_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPdf.Click
        RaiseEvent BtnPdfClick(btnPdf, e)
    End Sub

    Private Sub btnEleveur_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEleveur.Click
        RaiseEvent BtnEleveurClick(btnEleveur, e)
    End Sub

    Private Sub btnNutriments_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNutriments.Click
        RaiseEvent BtnNutrimentsClick(btnNutriments, e)
    End Sub

    Private Sub btnParcourirProjet_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnParcourirProjet.Click
        RaiseEvent BtnParcourirProjetClick(btnParcourirProjet, e)
    End Sub

    Private Sub btnCompleter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCompleter.Click
        RaiseEvent BtnCompleterClick(btnCompleter, e)
    End Sub

    Private Sub btnFichier_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFichier.Click
        RaiseEvent BtnFichierClick(btnFichier, e)
    End Sub

    Private Sub btnAjouterNutriment_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAjouterNutriment.Click
        RaiseEvent BtnAjouterNutrimentClick(btnAjouterNutriment, e)
    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExport.Click
        RaiseEvent BtnExportClick(btnExport, e)
    End Sub

    Private Sub btnCopie_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopie.Click
        RaiseEvent BtnCopieClick(btnCopie, e)
    End Sub

    Private Sub btnMiseAJour_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMiseAJour.Click
        RaiseEvent BtnMiseAJourClick(btnMiseAJour, e)
    End Sub

    Private Sub btnHeracles_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHeracles.Click
        RaiseEvent BtnHeraclesClick(btnHeracles, e)
    End Sub

    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnImport.Click
        RaiseEvent BtnImportClick(btnImport, e)
    End Sub

    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUp.Click
        RaiseEvent BtnUpClick(btnUp, e)
    End Sub

    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDown.Click
        RaiseEvent BtnDownClick(btnDown, e)
    End Sub

    ''' <summary>
    ''' Passes the incoming sender instead of the button field. For a handler attached with Handles
    ''' btnHelp.Click that sender is btnHelp, so subscribers get the same value either way.
    ''' </summary>
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHelp.Click
        RaiseEvent BtnHelpClick(sender, e)
    End Sub

    Private Sub btnArchivageAutomatique_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnArchivageAutomatique.Click
        RaiseEvent BtnArchivageAutomatiqueClick(btnArchivageAutomatique, e)
    End Sub

    ''' <summary>
    ''' Forwards the incoming sender, which for this Handles clause is btnCopierDepuis.
    ''' </summary>
    Private Sub btnCopierDepuis_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopierDepuis.Click
        RaiseEvent BtnCopierDepuisClick(sender, e)
    End Sub

    ''' <summary>
    ''' Despite its name, this handler is wired to Click, not to a mouse event, so it also fires
    ''' when the button is activated from the keyboard.
    ''' </summary>
    Private Sub btnMineralALaCarte_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMineralALaCarte.Click
        RaiseEvent BtnMineralCarteClick(sender, e)
    End Sub

    ''' <summary>
    ''' Declares e As Object, which relaxed delegate conversion allows for a Click handler. The
    ''' CType back to RoutedEventArgs succeeds because Click always supplies one, and it would throw
    ''' InvalidCastException for any other type.
    ''' </summary>
    Private Sub btnCalculer_Click(ByVal sender As Object, ByVal e As Object) Handles btnCalculer.Click
        RaiseEvent BtnCalculerClick(sender, CType(e, System.Windows.RoutedEventArgs))

    End Sub

    ''' <summary>
    ''' Forwards the incoming sender, which for this Handles clause is btnLibra.
    ''' </summary>
    Private Sub btnLibra_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLibra.Click
        RaiseEvent BtnLibraClick(sender, e)
    End Sub

#Region "Déclaration des Events"

    ''' <summary>
    ''' These events all share the (sender, RoutedEventArgs) shape used by WPF Click, so a screen
    ''' can attach one handler method to several of them.
    ''' </summary>
    Public Event BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnValiderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnSuivantClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnPrecedentClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnAjouterProduitClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnModeleImpressionClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnImprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnImprimerEtape4Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnBasculePMSClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnExtractionMelangeClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnMelangeCarteClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnRationAlternativeClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnBilanRationnementClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnPlanRationnementClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnExcelClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnComparaisonClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnAfficherFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnAfficherListeClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnPermutationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnRecupererClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnArchiverClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnInformationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnEmailClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnPdfClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnEleveurClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnNutrimentsClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnCompleterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnParcourirProjetClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnFichierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnAjouterNutrimentClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnExportClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnCopieClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnMiseAJourClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnHeraclesClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnImportClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnUpClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnDownClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnHelpClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnArchivageAutomatiqueClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnCopierDepuisClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnMineralCarteClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnCalculerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event BtnLibraClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

#End Region

    ''' <summary>
    ''' Must run after ButtonsView is assigned. With no view, DataContext becomes Nothing and the
    ''' final refresh throws NullReferenceException.
    ''' </summary>
    Public Sub Init()
        ' Translation happens before the view is attached and refreshed, so each InitXxx call
        ' translates the control again.
        GestionApplication.TraduireForm(Me)
        ' In WPF, child elements inherit DataContext, so this single assignment moves every
        ' element below the control from the old view to the new one.
        DataContext = Me.ButtonsView
        ' The new view computes its button states at once, without waiting for a caller to request
        ' a refresh.
        MiseAJourAffichageBoutonAction()
    End Sub

    'Déclaration des vues des boutons
    Private ButtonsView As ButtonsView


    ''' <summary>
    ''' Set by a screen's XAML on the band. SetCurrentValue keeps the buttons' bindings, so the view
    ''' installed by the next InitXxx still shows or hides them. A button's popup is its tooltip.
    ''' </summary>
    Public Property PrintVisibility As Visibility
        Get
            ' Returns the effective value, which is whatever set it last: a binding update or an
            ' earlier SetCurrentValue.
            Return btnImprimer.Visibility
        End Get
        Set(value As Visibility)
            ' In WPF, SetCurrentValue changes the value without removing a binding on the
            ' property, and a later update from the binding source overwrites it.
            btnImprimer.SetCurrentValue(VisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same SetCurrentValue pattern as PrintVisibility, applied to btnSupprimer.
    ''' </summary>
    Public Property SupprimerVisibility As Visibility
        Get
            Return btnSupprimer.Visibility
        End Get
        Set(value As Visibility)
            btnSupprimer.SetCurrentValue(VisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same SetCurrentValue pattern as PrintVisibility, applied to btnFermer.
    ''' </summary>
    Public Property FermerVisibility As Visibility
        Get
            Return btnFermer.Visibility
        End Get
        Set(value As Visibility)
            btnFermer.SetCurrentValue(VisibilityProperty, value)
        End Set
    End Property

    Public Property MenuVisibility As Visibility
        Get
            Return btnMenu.Visibility
        End Get
        Set(value As Visibility)
            ' A plain assignment sets a local value. In WPF that replaces any binding on btnMenu's
            ' Visibility, so view changes no longer reach it after this setter runs.
            btnMenu.Visibility = value
        End Set
    End Property

    Public Property PopupPrintTexte As String
        Get
            ' CStr converts the stored ToolTip object back to text; a string set through this
            ' property reads back unchanged.
            Return CStr(btnImprimer.ToolTip)
        End Get
        Set(value As String)
            btnImprimer.ToolTip = value
        End Set
    End Property

    Public Property PopupSupprimerTexte As String
        Get
            Return CStr(btnSupprimer.ToolTip)
        End Get
        Set(value As String)
            btnSupprimer.ToolTip = value
        End Set
    End Property

    ''' <summary>
    ''' Stores plain text as btnMenu's tooltip, replacing whatever tooltip content was there before.
    ''' </summary>
    Public Property PopupMenuTexte As String
        Get
            Return CStr(btnMenu.ToolTip)
        End Get
        Set(value As String)
            btnMenu.ToolTip = value
        End Set
    End Property

    ''' <summary>
    ''' Maps onto whether the tooltip is enabled, not onto any element's Visibility. Setting Visible
    ''' enables it, while Hidden and Collapsed both disable it. The getter returns only Visible or
    ''' Collapsed, so setting Hidden reads back as Collapsed.
    ''' </summary>
    Public Property PopupPrintVisibility As Visibility
        Get
            Return If(ToolTipService.GetIsEnabled(btnImprimer), Visibility.Visible, Visibility.Collapsed)
        End Get
        Set(value As Visibility)
            ToolTipService.SetIsEnabled(btnImprimer, value = Visibility.Visible)
        End Set
    End Property

    ''' <summary>
    ''' Same mapping as PopupPrintVisibility, applied to btnSupprimer's tooltip.
    ''' </summary>
    Public Property PopupSupprimerVisibility As Visibility
        Get
            Return If(ToolTipService.GetIsEnabled(btnSupprimer), Visibility.Visible, Visibility.Collapsed)
        End Get
        Set(value As Visibility)
            ToolTipService.SetIsEnabled(btnSupprimer, value = Visibility.Visible)
        End Set
    End Property

    ''' <summary>The import button has no visibility in the buttons view; it is shown directly.</summary>
    Public Sub AfficherBtnImport()
        ' Because this acts on the button and not on the view, the setting survives later InitXxx
        ' view swaps. In WPF it also replaces any binding btnImport has on Visibility.
        btnImport.Visibility = Visibility.Visible
    End Sub

End Class
