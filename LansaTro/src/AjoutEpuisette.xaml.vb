' Drives the WPF page used to add or edit one epuisette record through EpuisetteViewModel.
' AjouterEpuisette or ModifierEpuisette is the entry point: it sets the screen state, builds the
' parameter controls and combo lists in Init, and then records a snapshot of every editable value
' in RemplirControle. Later events change the view model's EpuisetteEnCours, and
' ValeurParametreChanged recomputes dependent parameters as the user types. On close or
' navigation, ModificationApportee compares the current values with the snapshot to decide whether
' to ask about saving. EnregistrerModifications writes the edits back through the view model and
' takes a fresh snapshot.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Public Class AjoutEpuisette

    ''' <summary>
    ''' Current mode, either AJOUT or MODIFICATION. EnregistrerModifications reads it to choose
    ''' between insert and update, and BtnFermerClick and the button bar also depend on it, so
    ''' AfficherEcran must set it before anything else runs.
    ''' </summary>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Caller page whose list is reloaded on close. It is assigned from an Object parameter, so the
    ''' caller must pass a Param_Eleveur or Nothing. When it is Nothing, closing from save or
    ''' navigation leaves the window open.
    ''' </summary>
    Private ParentPage As Param_Eleveur
    ''' <summary>
    ''' Declared WithEvents so that NavigationServiceNavigating is attached when the Loaded handler
    ''' assigns the page's NavigationService, and detached when the field is set back to Nothing.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' While False, ChangerCalcul pushes the calcul code into each parameter. While True, the
    ''' weight/dose/energy branch of ValeurParametreChanged exits early.
    ''' </summary>
    Private TableSaisie As Boolean = False

    'Permet de contrôler si on a modifié quelque chose
    Private controleDate As Date
    ''' <summary>
    ''' The calcul and race snapshots are set to Nothing when nothing is selected. EstClassEgal then
    ''' compares against Nothing.
    ''' </summary>
    Private controleCalcul As New Calcul
    Private controleRace As New Race
    Private controleParametres As List(Of ParametreEpuisette)
    ''' <summary>
    ''' Food snapshots hold "" when a combo has no selection, which matches the "" used on that side
    ''' in ModificationApportee.
    ''' </summary>
    Private controleAliment1 As String
    Private controleAliment2 As String
    Private controleAliment3 As String
    Private controleAliment4 As String

    ''' <summary>
    ''' Holds the record being edited (EpuisetteEnCours) and does all repository work. It is created
    ''' in the constructor, before any entry point is called.
    ''' </summary>
    Private ViewModel As EpuisetteViewModel

    ' ===========================================================================
    ' ====================== Méthodes métiers  ==================================
    ' ===========================================================================
    Public Sub New()
        InitializeComponent()
        'Init de l'aspect visuel 
        ucBandeauButtons.InitFermer()
        'View MODEL
        ViewModel = New EpuisetteViewModel
        TraduireForm(Me)
    End Sub

    ''' <summary>
    ''' The order matters. The new record must exist before Init reads its date, type and breeder.
    ''' The mode is set before the buttons are refreshed. RemplirControle runs last so that the
    ''' defaults filled in by Init count as unchanged.
    ''' </summary>
    Public Sub AjouterEpuisette(ByVal codeEleveur As Integer, ByVal codeTypeEpuisette As Integer, ByVal parent As Object)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ParentPage = parent
        ViewModel.CreateNewEpuisette(codeEleveur, codeTypeEpuisette)

        ' Sets the title and save button for insert mode. EnregistrerModifications later switches
        ' this to MODIFICATION after a successful insert.
        AfficherEcran(Declarations.EtatEcran.AJOUT)
        Init()
        MiseAJourAffichageBoutonAction()
        RemplirControle()

    End Sub

    ''' <summary>
    ''' OuvrirEpuisette runs after Init because it selects entries in the calcul, race and food
    ''' lists that Init has just loaded. The snapshot is taken after that, so loaded values are not
    ''' reported as edits.
    ''' </summary>
    Public Sub ModifierEpuisette(ByVal newEpuisette As Epuisette, ByVal parent As Object)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ParentPage = parent
        ViewModel.OpenEpuisette(newEpuisette)
        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        Init()
        OuvrirEpuisette()
        MiseAJourAffichageBoutonAction()
        RemplirControle()

    End Sub

    ''' <summary>
    ''' Leaves the wait cursor on. It is reset later by RemplirAliments or by the Loaded handler.
    ''' </summary>
    Private Sub Init()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Mouse.OverrideCursor = Cursors.Wait
        ' Setting the text raises TextChanged, which runs RemplirAliments right away. The food
        ' combos are therefore filled from this date before the labels below are set.
        txtDate.Text = ViewModel.EpuisetteEnCours.Date_releve
        AfficherAliments()
        ChargerListeRaces()
        ChargerListeCalcul()

        'Creation des labels
        Dim ListeParametre As List(Of ParametreEpuisette) = ViewModel.GetListeParametres
        ' Builds one EpuisetteElementControl per parameter. Each control reports value changes and
        ' end of edit back to this page.
        For Each param As ParametreEpuisette In ListeParametre
            CreeParametreEpuisette(param)
        Next

    End Sub

    ''' <summary>
    ''' Places each control on the canvas by scaling the stored coordinates. For example, PosX 3080
    ''' gives 3080/14 - 120 = 100 and PosY 4200 gives 4200/14 - 200 = 100.
    ''' </summary>
    Private Sub CreeParametreEpuisette(ByVal senderParametre As ParametreEpuisette)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Labels
        Dim uc As New EpuisetteElementControl
        uc.Init(senderParametre)
        canvEpuisette.Children.Add(uc)
        Canvas.SetLeft(uc, senderParametre.ParametreTypeEpuisettes.PosX / 14 - 120)
        Canvas.SetTop(uc, senderParametre.ParametreTypeEpuisettes.PosY / 14 - 200)
        ' The handlers expect the control to raise these events with the ParametreEpuisette as
        ' sender, because they cast sender to that type.
        AddHandler uc.ValeurChanged, AddressOf ValeurParametreChanged
        AddHandler uc.ParametreEndEdit, AddressOf ParametreEndEdit

    End Sub

    ''' <summary>
    ''' Copies names into the four labels by position. The list from the view model must hold at
    ''' least four entries, or indexing fails.
    ''' </summary>
    Public Sub AfficherAliments()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim increment As Integer = 0
        Dim listeAliment As List(Of String) = ViewModel.RenvoieListeAliments
        For Each control As TextBlock In {lblAliment1, lblAliment2, lblAliment3, lblAliment4}
            control.Text = listeAliment(increment)
            increment += 1
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the items of the four food combos and then reselects the foods already stored on
    ''' the record. It does nothing until the date text parses as a date, so partial typing in the
    ''' date box is ignored.
    ''' </summary>
    Private Sub RemplirAliments()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Covers TextChanged raised before the constructor has assigned ViewModel.
        If IsNothing(ViewModel) Then Exit Sub
        If Not IsDate(txtDate.Text) Then Exit Sub

        Mouse.OverrideCursor = Cursors.Wait
        ' The first three combos get products from categories 1, 2, 6 and 7. The fourth combo gets
        ' category 9 only (see the branch further down).
        Dim listeProduitsConcurrent As List(Of String) = ProduitRegionalRepository.GetListeProduitsRegionauxByCategories( _
            New Integer() {1, 2, 6, 7})
        Dim listeProduitsAutre As List(Of String) = ProduitRegionalRepository.GetListeProduitsRegionauxByCategories(New Integer() {9})

        'Changement dans liste
        For Each combo As ComboBox In {cboAliment1, cboAliment2, cboAliment3, cboAliment4}
            combo.Items.Clear()
            ' The type code decides the fixed header entries. For types 1 and 4 to 9, only combos
            ' 1 and 2 get the three header entries, and combos 3 and 4 with their labels are
            ' hidden. For types 2 and 3, combos 1 to 3 get them and combo 4 gets a single
            ' different entry. Other codes add no headers and hide nothing.
            Select Case ViewModel.EpuisetteEnCours.Code_type_epuisette
                'Soja , non soja, ensilage, RSP, /RO et SSLL , paille ensilage,  écrasé, ajouté, rationné 
                'Premiers aliments
                Case 1, 4, 5, 6, 7, 8, 9
                    If combo.Equals(cboAliment1) Or combo.Equals(cboAliment2) Then
                        combo.Items.Add(Traduire("Aliment concurrent"))
                        combo.Items.Add(Traduire("Tx soja"))
                        combo.Items.Add(Traduire("Tx colza"))
                    End If
                    lblAliment3.Visibility = Visibility.Collapsed
                    cboAliment3.Visibility = Visibility.Collapsed

                    lblAliment4.Visibility = Visibility.Collapsed
                    cboAliment4.Visibility = Visibility.Collapsed
                    'soja ALG, Non soja ALG
                Case 2, 3
                    If Not combo.Equals(cboAliment4) Then
                        combo.Items.Add(Traduire("Aliment concurrent"))
                        combo.Items.Add(Traduire("Tx soja"))
                        combo.Items.Add(Traduire("Tx colza"))
                    Else
                        combo.Items.Add(Traduire("Produit concurrent"))
                    End If

            End Select

            ' Product names are appended after the header entries, so the headers always stay at
            ' the top of each list.
            If combo.Equals(cboAliment4) Then
                For Each strAli In listeProduitsAutre
                    combo.Items.Add(strAli)
                Next
            Else
                For Each strAli In listeProduitsConcurrent
                    combo.Items.Add(strAli)
                Next
            End If
        Next
        Mouse.OverrideCursor = Cursors.Arrow

        'Affichage dans les combos
        If Not IsNothing(ViewModel.EpuisetteEnCours.ListeAlimentsEpuisette) Then

            For Each aliment As AlimentEpuisette In ViewModel.EpuisetteEnCours.ListeAlimentsEpuisette

                Select Case aliment.Ordre_affichage
                    Case 1
                        If Not (cboAliment1.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment1.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment1.SelectedItem = aliment.Nom_aliment
                    Case 2
                        If Not (cboAliment2.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment2.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment2.Text = aliment.Nom_aliment
                    Case 3
                        If Not (cboAliment3.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment3.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment3.Text = aliment.Nom_aliment
                    Case 4
                        If Not (cboAliment4.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment4.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment4.Text = aliment.Nom_aliment
                End Select

            Next
        End If

    End Sub

    ''' <summary>
    ''' Restores the saved calcul, race and foods into the controls, then loads the parameters and
    ''' applies the calcul. Any exception is reported through ErrorMessage, and the rest of the
    ''' restore is skipped.
    ''' </summary>
    Private Sub OuvrirEpuisette()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim calculTrouve As Calcul = CalculRepository.GetElementByCode(ViewModel.EpuisetteEnCours.Code_calcul, -1, -1)
            If Not IsNothing(calculTrouve) Then
                'Début modif 29.06.2015
                Dim calculExist As Boolean = False
                ' Items are matched by Code_calcul through late binding, so every item in
                ' ItemsSource must expose that property. If several match, the last one stays
                ' selected.
                For Each valItem In cboCalcul.ItemsSource
                    If valItem.Code_calcul = calculTrouve.Code_calcul Then
                        calculExist = True
                        cboCalcul.SelectedItem = valItem
                    End If
                Next
                ' A saved calcul that is absent from the offered list is added as a new Calcul
                ' filled by CopyFrom and then selected. The record's calcul is therefore shown
                ' rather than falling back to the INCONNU entry.
                If Not calculExist Then
                    Dim nouvCalc As New Calcul
                    nouvCalc.CopyFrom(calculTrouve)
                    Dim listCalc As List(Of Calcul) = cboCalcul.ItemsSource
                    If IsNothing(listCalc) Then
                        listCalc = New List(Of Calcul)
                    End If
                    listCalc.Add(nouvCalc)
                    cboCalcul.ItemsSource = listCalc
                    cboCalcul.SelectedItem = nouvCalc
                End If
            End If
            ' The race is looked up from its code and then drives both the combo selection and the
            ' read-only text box binding.
            ViewModel.EpuisetteEnCours.RaceX = RaceViewModel.GetElementByCode(ViewModel.EpuisetteEnCours.Code_race)

            cboRace.SelectedItem = ViewModel.EpuisetteEnCours.RaceX
            txtRace.DataContext = ViewModel.EpuisetteEnCours.RaceX

            'Charger les aliments sauvegardés

            Dim listeAlimentEp As List(Of AlimentEpuisette) = ViewModel.RenvoieListeAlimentsSauvegardes()
            For Each aliment As AlimentEpuisette In listeAlimentEp

                Select Case aliment.Ordre_affichage
                    Case 1
                        If Not (cboAliment1.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment1.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment1.SelectedItem = aliment.Nom_aliment
                    Case 2
                        If Not (cboAliment2.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment2.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment2.Text = aliment.Nom_aliment
                    Case 3
                        If Not (cboAliment3.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment3.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment3.Text = aliment.Nom_aliment
                    Case 4
                        If Not (cboAliment4.Items.Contains(aliment.Nom_aliment)) Then
                            cboAliment4.Items.Add(aliment.Nom_aliment)
                        End If
                        cboAliment4.Text = aliment.Nom_aliment
                End Select

            Next
            ' Parameters must be loaded before ChangerCalcul runs, because it sets criteria on
            ' them and writes parameter 27. Passing True for modification is forwarded to
            ' RenvoieListeProduitsEpuisette.
            ViewModel.ChargerParametres()
            ChangerCalcul(True, True)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub


    ''' <summary>
    ''' Fills the calcul combo with an INCONNU entry of code 0 placed first, followed by the view
    ''' model's list, and selects that entry. Elsewhere, code 0 means no calcul: ChangerCalcul hides
    ''' the ration, and saving stores Nothing.
    ''' </summary>
    Public Sub ChargerListeCalcul()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            'Pas de calcul pour les épuisettes lait
            Select Case ViewModel.EpuisetteEnCours.Code_type_epuisette
                ' For type codes 1, 5 and 8, the calcul and race pickers are hidden and the combo
                ' is left without an ItemsSource.
                Case 1, 5, 8        'maïs ensilage 
                    cboCalcul.Visibility = Visibility.Collapsed
                    lblCalcul.Visibility = Visibility.Collapsed
                    cboRace.Visibility = Visibility.Collapsed
                    lblRace.Visibility = Visibility.Collapsed
                Case Else
                    Dim listeCalcul = ViewModel.RenvoieListeCalculs()
                    ' Clearing the source first makes sure the new list replaces any earlier one.
                    ' Selecting nouvCalc afterwards raises SelectionChanged, so ChangerCalcul runs
                    ' with code 0.
                    cboCalcul.ItemsSource = Nothing
                    Dim listeCalculX As New List(Of Calcul)
                    Dim nouvCalc As New Calcul
                    nouvCalc.Code_calcul = 0
                    nouvCalc.Nom = Traduire("INCONNU")
                    listeCalculX.Add(nouvCalc)
                    listeCalculX.AddRange(listeCalcul)
                    cboCalcul.ItemsSource = listeCalculX
                    cboCalcul.SelectedItem = nouvCalc
            End Select

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try


    End Sub

    ''' <summary>
    ''' The number of races for the breeder's workshop, plus up to two linked workshops, decides the
    ''' race UI. Val turns a non-numeric linked code into 0 before CInt.
    ''' </summary>
    Public Sub ChargerListeRaces()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeRaces As List(Of Race) = AtelierEleveurRepository.GetListeRacesByAtelier(ViewModel.EpuisetteEnCours.Code_eleveur, ViewModel.EpuisetteEnCours.TypeEpuisettes.Code_atelier, CInt(Val(ViewModel.EpuisetteEnCours.TypeEpuisettes.Code_atelier_lie_1)), CInt(Val(ViewModel.EpuisetteEnCours.TypeEpuisettes.Code_atelier_lie_2)))

            ' With 0 races, all race controls are hidden. With 1, the race is shown read-only in
            ' the text box. With more, the combo is used.
            Select Case listeRaces.Count
                Case 0
                    lblRace.Visibility = Visibility.Collapsed
                    txtRace.Visibility = Visibility.Collapsed
                    cboRace.Visibility = Visibility.Collapsed
                Case 1
                    cboRace.Visibility = Visibility.Collapsed
                    txtRace.DataContext = listeRaces.Item(0)
                    txtRace.IsReadOnly = True
                    ' The single race is still given to the combo because ChangerCalcul checks
                    ' cboRace.Items.Count to rebuild the race display when no calcul is chosen.
                    cboRace.ItemsSource = listeRaces
                Case Else
                    txtRace.Visibility = Visibility.Collapsed
                    cboRace.ItemsSource = listeRaces
            End Select
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the baseline that ModificationApportee compares against. It runs after loading, after
    ''' each successful save and on Loaded. controleDate relies on the date text converting to a
    ''' Date.
    ''' </summary>
    Private Sub RemplirControle()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Permet de save tous les champs pour en suit comparer à la fermeture de la pop
        controleDate = txtDate.Text
        ' A fresh instance is filled from the selection, or the field is set to Nothing when
        ' nothing is selected.
        controleCalcul = New Calcul
        If Not IsNothing(cboCalcul.SelectedItem) Then
            controleCalcul.CopyFrom(cboCalcul.SelectedItem)
        Else
            controleCalcul = Nothing

        End If
        controleRace = New Race
        If Not IsNothing(ViewModel.EpuisetteEnCours.RaceX) Then
            controleRace.CopyFrom(ViewModel.EpuisetteEnCours.RaceX)
        Else
            controleRace = Nothing
        End If

        If Not IsNothing(cboAliment1.SelectedItem) Then
            controleAliment1 = cboAliment1.SelectedItem
        Else
            controleAliment1 = ""
        End If
        If Not IsNothing(cboAliment2.SelectedItem) Then
            controleAliment2 = cboAliment2.SelectedItem
        Else
            controleAliment2 = ""
        End If
        If Not IsNothing(cboAliment3.SelectedItem) Then
            controleAliment3 = cboAliment3.SelectedItem
        Else
            controleAliment3 = ""
        End If
        If Not IsNothing(cboAliment4.SelectedItem) Then
            controleAliment4 = cboAliment4.SelectedItem
        Else
            controleAliment4 = ""
        End If

        ' Fills controleParametres from the current parameter list. EstControleEgal later compares
        ' the same pair.
        FunctionsApplication.RemplirListeContorle(ViewModel.EpuisetteEnCours.ListeParametres, controleParametres)


    End Sub

    ''' <summary>
    ''' Returns True at the first difference from the snapshot, checking in this order: date text,
    ''' calcul, race, the four foods, then the parameters. The date is compared as text against the
    ''' snapshot's short date form.
    ''' </summary>
    Private Function ModificationApportee() As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not (IsEquals(txtDate.Text, controleDate.ToShortDateString)) Then
            Return True
        ElseIf Not (EstClassEgal(cboCalcul.SelectedItem, controleCalcul)) Then
            Return True
        ElseIf Not (EstClassEgal(ViewModel.EpuisetteEnCours.RaceX, controleRace)) Then
            Return True
        Else
            ' A combo with no selection counts as "", so clearing a food that was set in the
            ' snapshot is reported as a change.
            If Not IsNothing(cboAliment1.SelectedItem) Then
                If Not (IsEquals(cboAliment1.SelectedItem, controleAliment1)) Then
                    Return True
                End If
            Else
                If Not (IsEquals("", controleAliment1)) Then
                    Return True
                End If
            End If

            If Not IsNothing(cboAliment2.SelectedItem) Then
                If Not (IsEquals(cboAliment2.SelectedItem, controleAliment2)) Then
                    Return True
                End If
            Else
                If Not (IsEquals("", controleAliment2)) Then
                    Return True
                End If
            End If
            If Not IsNothing(cboAliment3.SelectedItem) Then
                If Not (IsEquals(cboAliment3.SelectedItem, controleAliment3)) Then
                    Return True
                End If
            Else
                If Not (IsEquals("", controleAliment3)) Then
                    Return True
                End If
            End If
            If Not IsNothing(cboAliment4.SelectedItem) Then
                If Not (IsEquals(cboAliment4.SelectedItem, controleAliment4)) Then
                    Return True
                End If
            Else
                If Not (IsEquals("", controleAliment4)) Then
                    Return True
                End If
            End If

            If Not (EstControleEgal(ViewModel.EpuisetteEnCours.ListeParametres, controleParametres)) Then
                Return True
            End If
        End If


        Return False

    End Function


    ''' <summary>
    ''' Copies the form back into EpuisetteEnCours and then inserts or updates it. It returns False
    ''' when the date is missing or when the view model call fails, and in either case the form
    ''' stays open.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Mettre à jour l'objet en cours :
        If IsDate(txtDate.Text) Then
            ViewModel.EpuisetteEnCours.Date_releve = txtDate.Text
        Else
            MsgBox(Traduire("Vous devez renseigner la date !"))
            Return False
        End If
        ' The race comes from whichever control is visible. The read-only text box gives its bound
        ' object's Code_race. The combo gives its selection, or Nothing. When neither is visible,
        ' 0 is used.
        If txtRace.Visibility = Visibility.Visible Then
            ViewModel.EpuisetteEnCours.Code_race = txtRace.DataContext.Code_race
        Else
            If cboRace.Visibility = Visibility.Visible Then
                If Not IsNothing(cboRace.SelectedItem) Then
                    ViewModel.EpuisetteEnCours.Code_race = cboRace.SelectedItem.Code_race
                Else
                    ViewModel.EpuisetteEnCours.Code_race = Nothing
                End If
            Else
                ViewModel.EpuisetteEnCours.Code_race = 0
            End If
        End If

        If Not IsNothing(cboCalcul.SelectedItem) Then
            ViewModel.EpuisetteEnCours.Code_calcul = CType(cboCalcul.SelectedItem, Calcul).Code_calcul
        Else
            ViewModel.EpuisetteEnCours.Code_calcul = 0
        End If
        ' Code 0, from the INCONNU entry or from no selection, is stored as no calcul, and the
        ' linked CalculX is cleared as well.
        If ViewModel.EpuisetteEnCours.Code_calcul = 0 Then
            ViewModel.EpuisetteEnCours.Code_calcul = Nothing
            ViewModel.EpuisetteEnCours.CalculX = Nothing
        End If

        'Insert en BDD
        Select Case EcranEnCours
            Case Declarations.EtatEcran.MODIFICATION
                ' The ration grid's current rows are passed along with the record.
                If (ViewModel.ModifierEpuisette(dgRation.ItemsSource)) Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case Declarations.EtatEcran.AJOUT
                If (ViewModel.AjouterEpuisette(dgRation.ItemsSource)) Then
                    ' After a successful insert the screen switches to update mode, so that saving
                    ' again updates this record instead of adding a second one.
                    EcranEnCours = Declarations.EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select
        ' A new baseline stops a later close from asking to save what was just saved.
        RemplirControle()
        Return True

    End Function

    ' ===========================================================================
    ' ============================ EVENEMENT  ==================================
    ' ===========================================================================
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons.btnEnregistrer, New RoutedEventArgs)
        End If


    End Sub

    ''' <summary>
    ''' The return value tells callers whether the close went ahead. When the sender is btnFermer,
    ''' unsaved changes trigger a Yes/No/Cancel question. Any other sender means the data was just
    ''' saved, or navigation is under way: the parent list is reloaded and the host Window is
    ''' closed, provided ParentPage is set.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Select Case EcranEnCours
            Case Declarations.EtatEcran.AJOUT, Declarations.EtatEcran.MODIFICATION
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    If ModificationApportee() Then
                        Dim reponse As Integer
                        reponse = MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                        ' MessageBoxResult values: 6 is Yes, which saves and then closes through
                        ' the save branch. 2 is Cancel, which keeps the page open and returns
                        ' False. Anything else, in practice No, closes without saving and without
                        ' reloading the parent list.
                        Select Case reponse
                            Case 6
                                If Not EnregistrerModifications() Then
                                    Return False
                                End If
                                Return BtnFermerClick(ucBandeauButtons.btnEnregistrer, New RoutedEventArgs)
                            Case 2
                                Return False
                            Case Else
                                ' The page is expected to be the direct content of a Window,
                                ' because Parent is cast to Window.
                                CType(Parent, Window).Close()
                                Return True
                        End Select
                    Else
                        CType(Parent, Window).Close()
                        Return True
                    End If
                Else
                    If Not IsNothing(ParentPage) Then
                        ParentPage.ChargerListeEpuisette()
                        ParentPage.MiseAJourAffichageBoutonAction()
                        CType(Parent, Window).Close()
                        Return True
                    End If
                End If
        End Select

        ' Reached for any other mode, or when ParentPage is Nothing on the non-btnFermer path. The
        ' close is reported as allowed, but no window is closed.
        Return True

    End Function

    ''' <summary>
    ''' Changing the date rebuilds the food lists, which depend on the date through RemplirAliments.
    ''' </summary>
    Private Sub TxtDateTextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtDate.TextChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RemplirAliments()
    End Sub

    Private Sub CboCalculSelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs) Handles cboCalcul.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChangerCalcul()
    End Sub

    ''' <summary>
    ''' Applies the selected calcul. A code other than 0 shows the ration controls, recomputes the
    ''' products and sets criteria and energy on the parameters. No calcul, or code 0, restores the
    ''' race chooser. cboChange resets the view to the product grid, and modification is passed
    ''' through to the view model.
    ''' </summary>
    Private Sub ChangerCalcul(Optional ByVal cboChange As Boolean = True, Optional ByVal modification As Boolean = False)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim listeProduitRation As New List(Of QuantiteProduitEpuisette)
        ViewModel.CalculEnCours = cboCalcul.SelectedItem


        ' Val means a null or non-numeric Code_calcul is treated as 0, which takes the no-calcul
        ' branch.
        If Not IsNothing(ViewModel.CalculEnCours) AndAlso Val(ViewModel.CalculEnCours.Code_calcul) <> 0 Then
            btnAfficherRation.Visibility = Visibility.Visible
            btnCacherRation.Visibility = Visibility.Collapsed
            ' A calcul that has its own race overrides the race chosen on the page and shows it
            ' read-only.
            If Not IsNothing(ViewModel.CalculEnCours.RaceX) Then

                txtRace.DataContext = ViewModel.CalculEnCours.RaceX
                txtRace.Visibility = Visibility.Visible
                cboRace.Visibility = Visibility.Collapsed
                lblRace.Visibility = Visibility.Visible
                txtRace.IsReadOnly = True
            End If

            If cboChange Then
                grdProduits.Visibility = Visibility.Visible
                dgRation.Visibility = Visibility.Collapsed
            End If


            listeProduitRation = ViewModel.RenvoieListeProduitsEpuisette(modification)
            ' With no products, both the product grid and the button that shows the ration are
            ' hidden. Otherwise the data grid gets the new list, even while it is collapsed.
            If IsNothing(listeProduitRation) OrElse listeProduitRation.Count = 0 Then
                grdProduits.Visibility = Visibility.Collapsed
                btnAfficherRation.Visibility = Visibility.Collapsed
            Else
                dgRation.ItemsSource = listeProduitRation
            End If

            ' Each parameter is told the active calcul code through SetCritere.
            If TableSaisie = False Then
                For Each param As ParametreEpuisette In ViewModel.EpuisetteEnCours.ListeParametres
                    param.SetCritere(ViewModel.CalculEnCours.Code_calcul)
                Next
            End If
            'Mettre CODE_ENERGIE J'ajoute 07.07.2015
            Dim energie As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                 Where par.Code_parametre = 27
                                                 Select par).SingleOrDefault

            ' Parameter 27, if present, is recomputed from the new ration list each time a calcul
            ' is applied.
            If Not IsNothing(energie) Then
                energie.Valeur = ViewModel.RenvoieEfficacite(listeProduitRation)
            End If

        Else
            btnAfficherRation.Visibility = Visibility.Collapsed
            btnCacherRation.Visibility = Visibility.Collapsed
            txtRace.Visibility = Visibility.Collapsed
            cboRace.Visibility = Visibility.Visible
            lblRace.Visibility = Visibility.Visible
            grdProduits.Visibility = Visibility.Visible
            dgRation.Visibility = Visibility.Collapsed

            ' Mirrors ChargerListeRaces. Zero races hides the race row. One race shows it in the
            ' text box. Several races leave the combo visible.
            If cboRace.Items.Count = 0 Then
                lblRace.Visibility = Visibility.Collapsed
                cboRace.Visibility = Visibility.Collapsed
            Else
                If cboRace.Items.Count = 1 Then
                    txtRace.Visibility = (Visibility.Visible)
                    txtRace.DataContext = cboRace.Items(0)
                    cboRace.Visibility = Visibility.Collapsed
                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Reacts to a parameter edit by recomputing the parameters that depend on it. The sender must
    ''' be the ParametreEpuisette itself. The flags collect the work first: parameter 27 from the
    ''' ration, the parameter whose code is in CodePoidsCalcule from RenvoiePoids, and parameter 22
    ''' from RenvoieGMQ. That work runs after the Select.
    ''' </summary>
    Public Sub ValeurParametreChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim RecalculerRation As Boolean = False
        Dim RecalculerTableau As Boolean = False
        Dim ModifierCalcul As Boolean = False

        Dim ParamChange As ParametreEpuisette = sender

        Dim SonEnergie As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                   Where par.Code_parametre = 18
                                                   Select par).SingleOrDefault

        Select Case ParamChange.Code_parametre
            ' Editing 14, 15, 16 or 30 recomputes 27. Editing 14 also re-applies the calcul first,
            ' resetting the view to the product grid.
            Case 14, 15, 16, 30
                If ParamChange.Code_parametre = 14 Then
                    ChangerCalcul(True)
                End If

                RecalculerRation = True

                Dim ParamMatin As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                          Where par.Code_parametre = 14
                                                          Select par).SingleOrDefault
                Dim ParamSoir As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                         Where par.Code_parametre = 15
                                                         Select par).SingleOrDefault
                Dim ParamMidi As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                         Where par.Code_parametre = 16
                                                         Select par).SingleOrDefault

                If Not IsNothing(ParamMatin) AndAlso Not IsNothing(ParamSoir) AndAlso Not IsNothing(ParamMidi) Then
                    ' When 14, 15 and 16 are all zero, no recompute happens and 27 is set to 0.
                    If Val(ParamMatin.Valeur) = 0 And (Val(ParamSoir.Valeur) = 0 And Val(ParamMidi.Valeur) = 0) Then
                        RecalculerRation = False
                        'Sinon au chargement, le calcul remet a zéro des valeurs qui sont en base
                        Dim RationMatin As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                                   Where par.Code_parametre = 27
                                                                   Select par).SingleOrDefault

                        If Not IsNothing(RationMatin) Then
                            RationMatin.Valeur = 0
                        End If ' AU LIEU de ParamMatin
                    End If
                End If
            ' Among codes 7, 8 and 18, the one left to compute is chosen once two of them are
            ' non-zero. That parameter is disabled, and its code is stored in CodePoidsCalcule.
            ' The choice is only made while CodePoidsCalcule is negative, or while TableSaisie is
            ' True.
            Case 7, 8, 18
                'Pas Les 2 au mm temps
                If ViewModel.CodePoidsCalcule < 0 Or TableSaisie = True Then
                    Dim ParamDose As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                         Where par.Code_parametre = 7
                                                         Select par).SingleOrDefault
                    Dim ParamPoidsCalcule As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                             Where par.Code_parametre = 8
                                                             Select par).SingleOrDefault

                    If Not IsNothing(ParamDose) AndAlso Not IsNothing(SonEnergie) AndAlso Not IsNothing(ParamPoidsCalcule) Then
                        ' The checks run in order and each can overwrite the previous one. For
                        ' example, with 7, 8 and 18 all non-zero, the code goes 8, then 7, then
                        ' 18. It ends at 18, and all three parameters are disabled.
                        If Val(SonEnergie.Valeur) <> 0 And Val(ParamDose.Valeur) <> 0 Then
                            ViewModel.CodePoidsCalcule = ParamPoidsCalcule.Code_parametre
                            ParamPoidsCalcule.EstEnabled = False
                        End If
                        If Val(SonEnergie.Valeur) <> 0 And Val(ParamPoidsCalcule.Valeur) <> 0 Then
                            ViewModel.CodePoidsCalcule = ParamDose.Code_parametre
                            ParamDose.EstEnabled = False
                        End If
                        If Val(ParamPoidsCalcule.Valeur) <> 0 And Val(ParamDose.Valeur) <> 0 Then
                            ViewModel.CodePoidsCalcule = SonEnergie.Code_parametre
                            SonEnergie.EstEnabled = False
                        End If
                    End If
                End If
                'Je prends d ans l'ordre
                If ViewModel.CodePoidsCalcule < 0 Or TableSaisie = True Then
                    Exit Sub
                End If
                ModifierCalcul = True
                RecalculerTableau = True
            Case 6, 21
                RecalculerTableau = True
            Case 26
                ' Code 26 re-applies the calcul without switching the grid or data grid view.
                ChangerCalcul(False)
        End Select

        If RecalculerRation Then
            Dim energie As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                 Where par.Code_parametre = 27
                                                 Select par).SingleOrDefault
            ' Parameter 27 is recomputed from the rows currently bound to the ration grid.
            energie.Valeur = ViewModel.RenvoieEfficacite(dgRation.ItemsSource)
        End If


        If ModifierCalcul Then
            Dim PoidsVifCalcule As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                         Where par.Code_parametre = ViewModel.CodePoidsCalcule
                                                         Select par).SingleOrDefault
            PoidsVifCalcule.Valeur = ViewModel.RenvoiePoids
        End If

        Dim ParamTypeAnimal As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                     Where par.Code_parametre = 6
                                                     Select par).SingleOrDefault
        Dim ParamLot As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                              Where par.Code_parametre = 21
                                              Select par).SingleOrDefault

        ' This runs after every edit. If 6, 18 or 21 is zero, 22 is reset to 0 and the table
        ' recompute is cancelled, even when it was requested above.
        If Not IsNothing(ParamTypeAnimal) And Not IsNothing(SonEnergie) And Not IsNothing(ParamLot) Then
            If Val(ParamTypeAnimal.Valeur) = 0 Or Val(SonEnergie.Valeur) = 0 Or Val(ParamLot.Valeur) = 0 Then
                RecalculerTableau = False
                Dim gmq As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                           Where par.Code_parametre = 22
                                                           Select par).SingleOrDefault
                If Not IsNothing(gmq) Then
                    gmq.Valeur = 0
                End If

            End If

        End If

        'Recalculer tableau Engraissement
        If RecalculerTableau Then

            ' Parameter 22 is only computed here when the record has no table rows. Existing table
            ' rows leave it untouched.
            If IsNothing(ViewModel.EpuisetteEnCours.ListeTableauEpuisette) OrElse ViewModel.EpuisetteEnCours.ListeTableauEpuisette.Count = 0 Then

                Dim GMQ As ParametreEpuisette = (From par In ViewModel.EpuisetteEnCours.ListeParametres
                                                            Where par.Code_parametre = 22
                                                            Select par).SingleOrDefault

                If Not IsNothing(GMQ) Then
                    GMQ.Valeur = ViewModel.RenvoieGMQ
                End If

            End If

        End If

    End Sub
    Public Sub SetListeDonneesAnimal(ByVal donnees As List(Of DonneeAnimalEpuisette))
        'Générer une ration à partir des données animales d'une liste

        ViewModel.SetListeDonneesAnimal(donnees)


    End Sub

    ''' <summary>
    ''' In both insert and update mode the save button is shown. The list button appears only when
    ''' the workshop code of the type is 3.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucBandeauButtons.MiseAJourAffichageBoutonAction()
        Select Case EcranEnCours
            Case Declarations.EtatEcran.AJOUT


                ucBandeauButtons.AfficherBtnEnregistrer()
                If ViewModel.EpuisetteEnCours.TypeEpuisettes.Code_atelier = 3 Then
                    ucBandeauButtons.AfficherBtnAfficheListe()
                End If
            Case Declarations.EtatEcran.MODIFICATION
                ucBandeauButtons.AfficherBtnEnregistrer()
                If ViewModel.EpuisetteEnCours.TypeEpuisettes.Code_atelier = 3 Then
                    ucBandeauButtons.AfficherBtnAfficheListe()
                End If


        End Select

    End Sub


    ' ===========================================================================
    ' ====================== Méthodes de form  ==================================
    ' ===========================================================================
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EcranEnCours = newEcran
        'ATTENTION => Un seul Titre pourrait suffir et coder les actions à faire dans FermerEcran
        Select Case EcranEnCours
            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification épuisette")

            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout épuisette")

        End Select
        MiseAJourAffichageBoutonAction()

    End Sub


    ''' <summary>
    ''' Navigating away runs the close logic with Me as sender, so it takes the branch that reloads
    ''' the parent without asking about changes. A False result cancels the navigation.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then

            e.Cancel = True
        Else
            ' Setting the WithEvents field to Nothing detaches this handler, so the later
            ' navigation does not run it again.
            navigation = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Captures the NavigationService once the page is loaded, takes a new baseline and clears the
    ''' wait cursor that Init left on.
    ''' </summary>
    Private Sub ParamEpuisetteLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        navigation = NavigationService
        'En mode saisie, le changement de page annule si modif
        RemplirControle()

        Mouse.OverrideCursor = Cursors.Arrow
    End Sub


    ''' <summary>
    ''' The two ration buttons switch between the data grid and the product grid, and each one hides
    ''' itself.
    ''' </summary>
    Private Sub BtnAfficherRationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAfficherRation.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        dgRation.Visibility = Visibility.Visible
        grdProduits.Visibility = Visibility.Collapsed
        btnAfficherRation.Visibility = Visibility.Collapsed
        btnCacherRation.Visibility = Visibility.Visible
    End Sub

    Private Sub BtnCacherRationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCacherRation.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        dgRation.Visibility = Visibility.Collapsed
        grdProduits.Visibility = Visibility.Visible
        btnAfficherRation.Visibility = Visibility.Visible
        btnCacherRation.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Checks an edited value against its type's bounds, where a bound of 0 counts as unset. This
    ''' only warns: the value stays as entered.
    ''' </summary>
    Private Sub ParametreEndEdit(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim ParamChange As ParametreEpuisette = sender
        ' When both bounds are set, for example Min 10, Max 50 and a value of 60, the message ends
        ' with "(10-50)".
        If Val(ParamChange.ParametreTypeEpuisettes.Min) <> 0 And Val(ParamChange.ParametreTypeEpuisettes.Max) <> 0 Then

            If ParamChange.Valeur < ParamChange.ParametreTypeEpuisettes.Min OrElse ParamChange.Valeur > ParamChange.ParametreTypeEpuisettes.Max Then
                MsgBox(Traduire("La valeur ne respecte pas les bornes") & " (" & ParamChange.ParametreTypeEpuisettes.Min & "-" & ParamChange.ParametreTypeEpuisettes.Max & ")")

            Else

            End If

        Else
            If Val(ParamChange.ParametreTypeEpuisettes.Max <> 0) Then
                If ParamChange.Valeur > ParamChange.ParametreTypeEpuisettes.Max Then
                    MsgBox(Traduire("La valeur ne respecte pas les bornes") & " (" & ParamChange.ParametreTypeEpuisettes.Min & "-" & ParamChange.ParametreTypeEpuisettes.Max & ")")
                    Exit Sub
                End If
            End If
            If Val(ParamChange.ParametreTypeEpuisettes.Min <> 0) Then
                If ParamChange.Valeur < ParamChange.ParametreTypeEpuisettes.Min Then
                    MsgBox(Traduire("La valeur ne respecte pas les bornes") & " (" & ParamChange.ParametreTypeEpuisettes.Min & "- ... )")
                Else

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Delete clears this combo. The food list is then rebuilt here, because SelectionChanged stops
    ''' when the selection is empty and would leave the list unchanged.
    ''' </summary>
    Private Sub CboAlimentKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cboAliment1.KeyUp, cboAliment2.KeyUp, cboAliment3.KeyUp, cboAliment4.KeyUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim increment As Integer = 1
        If e.Key = Key.Delete Then
            CType(sender, ComboBox).SelectedItem = Nothing
            ViewModel.EpuisetteEnCours.ListeAlimentsEpuisette = New List(Of AlimentEpuisette)
            For Each combo As ComboBox In {cboAliment1, cboAliment2, cboAliment3, cboAliment4}
                If Not IsNothing(combo.SelectedItem) Then
                    Dim alimentX As New AlimentEpuisette
                    alimentX.Code_epuisette = ViewModel.EpuisetteEnCours.Code_epuisette
                    alimentX.Code_user = CODE_TECHNICIEN_BASE
                    alimentX.Code_region_user = CODE_REGION_BASE
                    alimentX.Nom_aliment = combo.SelectedItem
                    ' Ordre_affichage keeps the combo position even when an earlier combo is
                    ' empty. For example, clearing combo 2 leaves orders 1, 3 and 4, which
                    ' RemplirAliments uses to restore each name into its own combo.
                    alimentX.Ordre_affichage = increment
                    ViewModel.EpuisetteEnCours.ListeAlimentsEpuisette.Add(alimentX)
                End If
                increment += 1
            Next
        End If
    End Sub


    ''' <summary>
    ''' Any non-empty selection rebuilds ListeAlimentsEpuisette from all four combos, numbered by
    ''' position from 1 to 4.
    ''' </summary>
    Private Sub CboAlimentSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboAliment1.SelectionChanged, cboAliment2.SelectionChanged, cboAliment3.SelectionChanged, cboAliment4.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(sender.SelectedItem) Then Exit Sub

        Dim increment As Integer = 1
        ViewModel.EpuisetteEnCours.ListeAlimentsEpuisette = New List(Of AlimentEpuisette)
        For Each combo As ComboBox In {cboAliment1, cboAliment2, cboAliment3, cboAliment4}
            If Not IsNothing(combo.SelectedItem) Then
                Dim alimentX As New AlimentEpuisette
                alimentX.Code_epuisette = ViewModel.EpuisetteEnCours.Code_epuisette
                alimentX.Code_user = CODE_TECHNICIEN_BASE
                alimentX.Code_region_user = CODE_REGION_BASE
                alimentX.Nom_aliment = combo.SelectedItem
                alimentX.Ordre_affichage = increment
                ViewModel.EpuisetteEnCours.ListeAlimentsEpuisette.Add(alimentX)
            End If
            increment += 1
        Next
    End Sub


    ''' <summary>
    ''' Opens the table page as a modal window owned by the main window. It receives this page and
    ''' the current record.
    ''' </summary>
    Private Sub BtnAfficherListeClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherListeClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'Charger une page de tableau épuisette
        Dim windowX As New WindowVide
        Dim pageX As New TableauEpuisette
        pageX.Init(Me, ViewModel.EpuisetteEnCours)
        windowX.Owner = Declarations.MyMainWindow
        windowX.Content = pageX
        windowX.ShowDialog()

    End Sub

    ''' <summary>
    ''' Keeps RaceX in step with the combo. ModificationApportee and RemplirControle read RaceX, not
    ''' the combo.
    ''' </summary>
    Private Sub CboRaceSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboRace.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ViewModel.EpuisetteEnCours.RaceX = cboRace.SelectedItem
    End Sub
End Class
