' Edits one ITK record, held in ViewModel.ITKEnCours, across two screens: a parametrage screen
' (rations, product lists, reference ages, progression steps) and a results screen (quantity
' tables, efficacity controls, comments). Init opens or clones the record, fills the combos,
' restores saved values, and then snapshots every control so that ModificationApportee can later
' detect changes. BtnSuivantClick checks the age/step pairs, rebuilds only the tables whose inputs
' differ from the snapshots, and switches to results. Saving goes through the name panel; its
' Valider handler inserts or replaces the data for the screen currently shown. Closing by button
' or window asks to save when a change is found.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Itineraires
Partial Public Class GenisseDElevage
    Inherits Windows.Controls.Page

    Private Const CODE_GE_PRODUCTION As Integer = 13
    ''' <summary>
    ''' Selects the single non-archived TypeITK in Init, and the atelier passed to Init when an ITK
    ''' is cloned from the product list.
    ''' </summary>
    Private Const CODE_ATELIER_GE As Integer = 2
    Private Const CODE_TYPE_ITK_GE As Integer = 6
    ''' <summary>
    ''' Stage codes for the 6-month block (13) and the calving block (14). The same pair keys the
    ''' product lists, quantity tables, efficacity controls and saved data, so each block must use
    ''' the same code throughout.
    ''' </summary>
    Private Const CODE_ETAPE_GE_06MOIS As Integer = 13
    Private Const CODE_ETAPE_GE_6VELAGE As Integer = 14

    ''' <summary>
    ''' Comment block numbers, one per comment text box. ChargeCommentaires reads with them and
    ''' AjouterCommentaires writes with them, so the mapping from number to box must match in both.
    ''' </summary>
    Private Const NO_BLOC_GE_02MOIS = 1
    Private Const NO_BLOC_GE_06MOIS = 2
    Private Const NO_BLOC_GE_6VELAGE = 3

    ''' <summary>
    ''' Lower bound of the level range 22–23 used for 6-month rations. InitialiserListeRation6Mois
    ''' filters with it, and ChargeRationsEnregistrees prefixes saved rations outside it with "*".
    ''' </summary>
    Private Const CODE_NIVEAU As Integer = 22

    Private Const CODE_RACE_A_VIANDE As Integer = 12
    Private Const CODE_RACE_LAITIERE As Integer = 11

#Region "Déclaration Variables"
    ''' <summary>
    ''' WithEvents, so assigning it in GenisseDElevageLoaded attaches GEClosing to the hosting
    ''' window's Closing event.
    ''' </summary>
    Dim WithEvents win As System.Windows.Window
    ''' <summary>
    ''' Set to True just before the page closes its own window, so the Closing handler then lets the
    ''' close through without asking a second time.
    ''' </summary>
    Dim AbandonnerRoadBook As Boolean = False
    ''' <summary>
    ''' Screen currently shown. It decides whether a save stores parametrage or results, and what
    ''' UCListeProduitsValider does with the chosen item.
    ''' </summary>
    Dim EcranEnCours As EtatEcran

    ''' <summary>
    ''' Creation, Clone or Modification. Any non-Modification state inserts a new record on save;
    ''' after each save it becomes Modification, so later saves replace the data instead.
    ''' </summary>
    Public ITKState As State
    Public type_ITK As TypeITK
    Public Atelier As Atelier
    Public RaceEnCours As Race

    'Control
    Private controle6Mois As List(Of TableauRation)         'Tableau rations 6 mois
    Private controleVelage1 As List(Of TableauRation)       'Tableau rations vêlage début
    Private controleVelage2 As List(Of TableauRation)       'Tableau rations vêlage fin
    ''' <summary>
    ''' Declared without a type, so it is Object; RemplirControleResultats fills it from the 6-month
    ''' efficacity control for later comparison.
    ''' </summary>
    Private controle6MoisEolia                              'Eolia à 6 mois
    Private controleVelageEolia                             'Eolia à Velage
    ''' <summary>
    ''' Starts as a non-null string so the Equals calls in ModificationApportee work even before the
    ''' first snapshot.
    ''' </summary>
    Private controle0_2MoisCommentaire As String = ""       'Commentaire bloc naissance
    Private controle6MoisCommentaire As String = ""         'Commentaire bloc 6 mois
    Private controleVelageCommentaire As String = ""        'Commentaire bloc velage
    Private controleNaissEolia As List(Of ProduitEoliaITK)
    ''' <summary>
    ''' Snapshot of the two 6-month rations in debut/fin order, compared against the combos in
    ''' ModificationApportee and BtnSuivantClick.
    ''' </summary>
    Private controleRations6Mois As List(Of Calcul)              'Rations à 6 mois
    ''' <summary>
    ''' Separate Calcul filled by CopyFrom, or Nothing when no ration was selected. A differing
    ''' selection triggers a table rebuild in BtnSuivantClick.
    ''' </summary>
    Private controleRationVelageDeb As Calcul                    'Première ration velage
    Private controleRationVelageFin As Calcul                    'Dernière ration velage
    Private controleParam6MoisEolia As List(Of ProduitEolia)    'Produits Eolia, bloc 6 mois
    Private controleParamVelageEolia As List(Of ProduitEolia)   'Produits Eolia, bloc velage
    ''' <summary>
    ''' Page that opened this one. Its ITK list is reloaded with ChargerListeITK whenever this page
    ''' is allowed to close.
    ''' </summary>
    Public ParentPage As Param_Eleveur
    ''' <summary>
    ''' Set when the age/step pair of a calving block changes. BtnSuivantClick consumes it to
    ''' rebuild that block's table and columns, then clears it.
    ''' </summary>
    Private PasChanged1 As Boolean = False
    Private PasChanged2 As Boolean = False

#End Region

    ''' <summary>
    ''' Sauvegarde du contrôle des données de la page avant de sauvegarder
    ''' </summary>
    ''' <types>Variable "Globale"</types>
    ''' <date>15/09/2010</date>
    Private controleAgeReference As List(Of Nullable(Of Integer))

    ''' <summary>
    ''' Sauvegarde du contrôle des données de la page avant de sauvegarder
    ''' </summary>
    ''' <types>Variable "Globale"</types>
    ''' <date>15/09/2010</date>
    Private controlePasProgression As List(Of Nullable(Of Single))

    ''' <summary>
    ''' Holds ITKEnCours, the record being edited. Every load and save of rations, products,
    ''' comments and tables goes through it.
    ''' </summary>
    Private ViewModel As GenisseDElevageViewModel = New GenisseDElevageViewModel()


    ''' <summary>
    ''' init the page
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        'initialisation page
        InitializeComponent()
        'traduction page
        TraduireForm(Me)
        ' Prepares the shared button band before AfficherEcran asks it to update for the starting
        ' screen.
        ucBandeauButtons.InitITK()

        'taille page
        LayoutRootResultats.Visibility = Windows.Visibility.Collapsed
        ' Both layout roots exist at once; only their Visibility decides which screen is seen, and
        ' AfficherEcran keeps them in step with EcranEnCours.
        LayoutRootParametrage.Visibility = Windows.Visibility.Visible

        optListeProduits.VerticalAlignment = Windows.VerticalAlignment.Center
        optListeProduits.HorizontalAlignment = Windows.HorizontalAlignment.Center

        LayoutRootResultats.Visibility = Windows.Visibility.Collapsed
        LayoutRootParametrage.Visibility = Windows.Visibility.Visible

        'ajouter aux produits
        ucListeProduits.VerticalAlignment = Windows.VerticalAlignment.Center
        ucListeProduits.HorizontalAlignment = Windows.HorizontalAlignment.Center

        'changement produit
        ucChoixProduitEolia.VerticalAlignment = Windows.VerticalAlignment.Center
        ucChoixProduitEolia.HorizontalAlignment = Windows.HorizontalAlignment.Center

        'Nom ITK
        ucSaisieNom.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ucSaisieNom.VerticalAlignment = Windows.VerticalAlignment.Center

        ' Modal panels start hidden. Handlers show them and use UnenabledBorder or IsEnabled to
        ' block the page behind them.
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        ucSaisieNom.Visibility = Windows.Visibility.Collapsed

        UnenabledBorder.Visibility = Windows.Visibility.Collapsed

        ' Starts on the parametrage screen. Init may switch to results when the record already has
        ' saved results.
        AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)
    End Sub

    ''' <summary>
    ''' Init the Roadbook and load the itk histo
    ''' </summary>
    ''' <param name="newRace"></param>
    ''' <param name="newAtelier"></param>
    ''' <param name="newITK"></param>
    ''' <param name="newState"></param>
    ''' <param name="pageEleveur"></param>
    ''' <remarks></remarks>
    Public Sub Init(ByVal newRace As Race, ByVal newAtelier As Atelier, ByVal newITK As ITK, ByVal newState As State, ByVal pageEleveur As Object)
        ' Loading order matters: the ITK is opened first, the combos are filled next, and saved
        ' values are applied last, so restored selections find matching items.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ChargerAffichageSociete()
        Me.ITKState = newState
        ParentPage = pageEleveur
        ' Clone and Open give ITKEnCours the given record's data through different ViewModel
        ' calls; only non-clones recolour the page below.
        If Me.ITKState = State.Clone Then
            Me.ViewModel.CloneITK(newITK)
        Else
            Me.ViewModel.OpenITK(newITK)
        End If
        Me.Atelier = newAtelier
        Me.RaceEnCours = newRace
        ' Stamps the chosen race onto the record. ChangerTheme reads this code and the ration
        ' lists are filtered by the same race.
        ViewModel.ITKEnCours.Code_race = RaceEnCours.Code_race
        If Not Me.ITKState = State.Clone Then
            ChangerTheme()
        End If

        ' Single throws unless exactly one non-archived TypeITK exists for atelier 2; this call is
        ' not inside a Try.
        Me.type_ITK = db.TypeITK.Where(Function(type) type.Code_atelier = CODE_ATELIER_GE And type.Archive = False).Select(Function(type) type).Single

        'charger listes produits
        If Me.ITKState = State.Creation Then
            ' A new record gets default product lists per stage; any other state loads the
            ' products already attached to the ITK.
            InitialiserListesEolia()
        Else
            ChargerListesEolia()
        End If
        'charger listes calculs
        InitialiserListeRation6Mois()
        ' Both ration lists are built before ChargeRationsEnregistrees, which selects saved
        ' rations inside these lists or appends missing ones.
        InitialiserListeRationVelage()

        'charger age reference
        ChargeAgeReference()

        'charger les pas de progression possible
        ChargePasProgression()

        ' A new record has nothing saved, so only the default lists and empty combos remain.
        If Me.ITKState <> State.Creation Then
            ChargeRationsEnregistrees()
            ChargerListesEolia()
            ChargeCommentaires()
            ChargeAgeEnregistre()
            ChargePasEnregistre()
            ' When results exist, the page reloads the efficacity controls, comments and tables,
            ' and opens directly on the results screen.
            If ViewModel.EstResultatsSauvegardes() Then
                'charge efficacité résultats
                Me.opt6MoisEfficaciteRes.Load(Me.ViewModel.ITKEnCours.Code_itk, CODE_ETAPE_GE_06MOIS, 1, Me.ViewModel.ITKEnCours)
                Me.optVelageEfficaciteRes.Load(Me.ViewModel.ITKEnCours.Code_itk, CODE_ETAPE_GE_6VELAGE, 2, Me.ViewModel.ITKEnCours)
                'charger les commentaires
                Me.ChargeCommentaires()
                'charger les tableaux
                ChargeTableaux()
                ' Restoring the saved age/step values may have raised the selection handler, which
                ' sets these flags; clearing them keeps loaded values from counting as user
                ' changes.
                PasChanged1 = False
                PasChanged2 = False
                'charger nom eleveur
                ChargeNomEleveur()
                ' Takes the results baseline while the results are freshly loaded; it is taken
                ' again at the end of Init.
                RemplirControleResultats()
                AfficherEcran(EtatEcran.ECRAN_RESULTATS)
            End If
        End If

        ' Baselines are taken only after every load, so ModificationApportee reports False for an
        ' untouched page.
        RemplirControleParametrage()
        RemplirControleResultats()
    End Sub

    ''' <summary>
    ''' detect the change of age de reference or pas de progression
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CbPasDeProgressionSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cbPasDeProgression1.SelectionChanged, cbPasDeProgression2.SelectionChanged, cbAgeDeReferance1.SelectionChanged, cbAgeDeReferance2.SelectionChanged
        ' One handler for all four age/step combos. A pair is applied only when both of its combos
        ' have a selection; a half-chosen pair leaves the record unchanged.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(cbPasDeProgression1.SelectedItem) And Not IsNothing(cbAgeDeReferance1.SelectedItem) Then
            ViewModel.ITKEnCours.Pas_progression_1 = cbPasDeProgression1.SelectedItem
            ViewModel.ITKEnCours.Age_reference_1 = cbAgeDeReferance1.SelectedItem
            ' If the ration is unchanged since the last snapshot, the table is rebuilt here for
            ' the new ages. A changed ration is left for BtnSuivantClick, which rebuilds on the
            ' ration difference.
            If Not IsNothing(cbRationVelageDebut.SelectedItem) Then
                If EstClassEgal(cbRationVelageDebut.SelectedItem, controleRationVelageDeb) Then
                    RemplirTableauVelageDebut()
                    ChargerGridVelage1()
                End If
            End If
            ' Marks the pair as changed even when the table was rebuilt, so BtnSuivantClick still
            ' refreshes the block.
            PasChanged1 = True
        End If
        If Not IsNothing(cbPasDeProgression2.SelectedItem) And Not IsNothing(cbAgeDeReferance2.SelectedItem) Then
            ViewModel.ITKEnCours.Pas_progression_2 = cbPasDeProgression2.SelectedItem
            ViewModel.ITKEnCours.Age_reference_2 = cbAgeDeReferance2.SelectedItem
            If Not IsNothing(cbRationVelageFin.SelectedItem) Then
                If EstClassEgal(cbRationVelageFin.SelectedItem, controleRationVelageFin) Then
                    RemplirTableauVelageFin()
                    ChargerGridVelage2()
                End If
            End If
            PasChanged2 = True
        End If
    End Sub

    ''' <summary>
    ''' affiche les colonnes en functions du pas de progression et de l'age de reference
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerGridVelage1()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Column headers are built from this list. Its Integer type rounds the Single ages it
        ' receives.
        Dim ListColumn As New Collections.Generic.List(Of Integer)
        If Not IsNothing(ViewModel.ITKEnCours.Pas_progression_1) And Not IsNothing(ViewModel.ITKEnCours.Age_reference_1) Then
            Dim ageDeReference As Single = ViewModel.ITKEnCours.Age_reference_1.Value
            Dim pasProgression As Single = ViewModel.ITKEnCours.Pas_progression_1.Value
            ' Starts two steps below the reference age and moves up a step at a time until it
            ' reaches 6. Example: reference 8, step 2 gives 4, then 6.
            Dim AgeInf As Single = ageDeReference - 2 * pasProgression
            While AgeInf < 6
                AgeInf = AgeInf + pasProgression
            End While
            ' Goes two steps above the reference and moves down until it is at most 12. Example:
            ' reference 8, step 2 gives 12, which is kept, so the columns are 6, 8, 10 and 12.
            Dim AgeSup As Single = ageDeReference + 2 * pasProgression
            While AgeSup > 12
                AgeSup = AgeSup - pasProgression
            End While
            ' Number of gaps between the first and last age. For 6 to 12 with step 2 this is 3, so
            ' the loop below adds 4 ages.
            Dim nbColonne As Integer = (AgeSup - AgeInf) / pasProgression
            For i As Integer = 0 To nbColonne
                Dim ageCourant As Single = AgeInf + i * pasProgression
                ListColumn.Add(ageCourant)
            Next
            ' Quantity columns are 1 to 5 of dgVelage, and column 0 is not touched. Ages fill
            ' columns from the left and unused ones collapse; reference 12, step 1 gives 10, 11,
            ' 12, so columns 4 and 5 collapse.
            For i As Integer = 1 To 5
                If i <= ListColumn.Count Then
                    dgVelage.Columns.Item(i).Header = ListColumn.Item(i - 1).ToString + " m"
                    dgVelage.Columns.Item(i).Visibility = Windows.Visibility.Visible
                Else
                    dgVelage.Columns.Item(i).Visibility = Windows.Visibility.Collapsed
                End If
            Next
        Else
            ' With no complete age/step pair, every quantity column is hidden and only column 0
            ' stays as it was.
            dgVelage.Columns.Item(1).Visibility = Windows.Visibility.Collapsed
            dgVelage.Columns.Item(2).Visibility = Windows.Visibility.Collapsed
            dgVelage.Columns.Item(3).Visibility = Windows.Visibility.Collapsed
            dgVelage.Columns.Item(4).Visibility = Windows.Visibility.Collapsed
            dgVelage.Columns.Item(5).Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' affiche les colonnes en functions du pas de progression et de l'age de reference
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerGridVelage2()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim ListColumn As New Collections.Generic.List(Of Integer)
        If Not IsNothing(ViewModel.ITKEnCours.Pas_progression_2) And Not IsNothing(ViewModel.ITKEnCours.Age_reference_2) Then
            ' Reads the age and step from the combos, after checking that the record holds both
            ' values.
            Dim ageDeReference As Single = Me.cbAgeDeReferance2.SelectedItem
            Dim pasProgression As Single = Me.cbPasDeProgression2.SelectedItem
            Dim AgeInf As Single = ageDeReference - 2 * pasProgression
            ' Same scheme as ChargerGridVelage1 with the window 13–24. Example: reference 20, step
            ' 2 gives columns 16, 18, 20, 22, 24.
            While AgeInf < 13
                AgeInf = AgeInf + pasProgression
            End While
            Dim AgeSup As Single = ageDeReference + 2 * pasProgression
            ' Reference ages above 24 can leave AgeSup below AgeInf. Reference 30, step 2 gives
            ' AgeInf 26 and AgeSup 24, so nbColonne is -1, no ages are added, and all five columns
            ' collapse.
            While AgeSup > 24
                AgeSup = AgeSup - pasProgression
            End While
            Dim nbColonne As Integer = (AgeSup - AgeInf) / pasProgression
            For i As Integer = 0 To nbColonne
                Dim ageCourant As Single = AgeInf + i * pasProgression
                ListColumn.Add(ageCourant)
            Next
            For i As Integer = 1 To 5
                If i <= ListColumn.Count Then
                    dgVelage2.Columns.Item(i).Header = ListColumn.Item(i - 1).ToString + " m"
                    dgVelage2.Columns.Item(i).Visibility = Windows.Visibility.Visible
                Else
                    dgVelage2.Columns.Item(i).Visibility = Windows.Visibility.Collapsed
                End If
            Next
        Else
            dgVelage2.Columns.Item(1).Visibility = Windows.Visibility.Collapsed
            dgVelage2.Columns.Item(2).Visibility = Windows.Visibility.Collapsed
            dgVelage2.Columns.Item(3).Visibility = Windows.Visibility.Collapsed
            dgVelage2.Columns.Item(4).Visibility = Windows.Visibility.Collapsed
            dgVelage2.Columns.Item(5).Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Fonction qui charge les produits par défaut dans les listes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitialiserListesEolia()
        ' Used only for a new record. Each list view gets the default products for its stage code.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A failure is logged by ErrorMessage and the list views keep whatever source they had.
        Try
            'Produits 6 mois
            lvEolia6Mois.ItemsSource = ViewModel.InitialiserListesEolia(CODE_ETAPE_GE_06MOIS)

            'lvEoliaVelage
            lvEoliaVelage.ItemsSource = ViewModel.InitialiserListesEolia(CODE_ETAPE_GE_6VELAGE)

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' charge les produits de l'itk dans les listes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListesEolia()
        ' Replaces both list views' sources with the products saved on the ITK. In Init it runs
        ' again after ChargeRationsEnregistrees for records that are not new.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Produits 6 mois
            lvEolia6Mois.ItemsSource = ViewModel.ChargerListesEolia(CODE_ETAPE_GE_06MOIS)

            'lvEoliaVelage
            lvEoliaVelage.ItemsSource = ViewModel.ChargerListesEolia(CODE_ETAPE_GE_6VELAGE)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub


    ''' <summary>
    ''' Initialiser la liste des rations 6 mois
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitialiserListeRation6Mois()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Both 6-month combos receive the same list instance. An item appended to one combo's
            ' source in ChargeRationsEnregistrees is therefore in the other's list too.
            Dim listRation6Mois As List(Of Calcul) = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_ETAPE_GE_06MOIS}), RaceEnCours.Code_race, CODE_NIVEAU, 23)
            cbRation6MoisDebut.ItemsSource = listRation6Mois
            cbRation6MoisFin.ItemsSource = listRation6Mois
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' initialise la liste des rations velage
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitialiserListeRationVelage()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Level bounds 31–32 match the range that ChargeRationsEnregistrees checks for ration
            ' slots 4 and 5.
            Dim listRationVelage As List(Of Calcul) = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_ETAPE_GE_06MOIS}), RaceEnCours.Code_race, 31, 32)
            cbRationVelageDebut.ItemsSource = listRationVelage
            cbRationVelageFin.ItemsSource = listRationVelage
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' init la combobox age de reference
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargeAgeReference()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Clears before filling, so repeated Init calls, as when cloning from the product list, do
        ' not duplicate items.
        Me.cbAgeDeReferance1.Items.Clear()
        Me.cbAgeDeReferance2.Items.Clear()
        ' Age window 6–12 months for the first pair and 13–36 for the second. ChargerGridVelage2
        ' only shows columns up to 24.
        For i As Integer = 6 To 12
            Me.cbAgeDeReferance1.Items.Add(i)
        Next
        For i As Integer = 13 To 36
            Me.cbAgeDeReferance2.Items.Add(i)
        Next
    End Sub

    ''' <summary>
    ''' charge les pas de progression possible
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargePasProgression()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.cbPasDeProgression1.Items.Clear()
        Me.cbPasDeProgression2.Items.Clear()
        ' Single loop variable, so the step combos hold the Single values 1 and 2. Their
        ' SelectedItem is later read into Nullable(Of Single).
        For i As Single = 1 To 2 Step 1
            Me.cbPasDeProgression1.Items.Add(i)
            Me.cbPasDeProgression2.Items.Add(i)
        Next
    End Sub

    ''' <summary>
    ''' Trouver automatiquement le pas de progression et l'age de reference de la donnée
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargeAgeEnregistre()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(ViewModel.ITKEnCours.Age_reference_1) Then
            ' Writes the stored age as text. The combos must already hold their items from
            ' ChargeAgeReference for this to correspond to a listed value.
            Me.cbAgeDeReferance1.Text = ViewModel.ITKEnCours.Age_reference_1
        End If
        If Not IsNothing(ViewModel.ITKEnCours.Age_reference_2) Then
            Me.cbAgeDeReferance2.Text = ViewModel.ITKEnCours.Age_reference_2
        End If
    End Sub

    ''' <summary>
    ''' Trouver automatiquement le pas de progression et l'age de reference de la donnée
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargePasEnregistre()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(ViewModel.ITKEnCours.Pas_progression_1) Then
            ' Same for the steps, which must already be listed by ChargePasProgression.
            Me.cbPasDeProgression1.Text = ViewModel.ITKEnCours.Pas_progression_1
        End If
        If Not IsNothing(ViewModel.ITKEnCours.Pas_progression_2) Then
            Me.cbPasDeProgression2.Text = ViewModel.ITKEnCours.Pas_progression_2
        End If
    End Sub

    ''' <summary>
    ''' charge les rations enregistre
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargeRationsEnregistrees()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Saved rations are numbered 2 to 5 in combo order: 6-month debut, 6-month fin, calving
        ' debut, calving fin. AjouterCalculITK saves them with the same numbering, starting at 2.
        Dim numration As Integer = 2
        For Each cmbRation As ComboBox In {cbRation6MoisDebut, cbRation6MoisFin, cbRationVelageDebut, cbRationVelageFin}
            Try
                ' SingleOrDefault gives Nothing when no ration is stored for this number, which
                ' leaves the combo empty. More than one match throws, and the exception is logged
                ' for this combo only.
                Dim ration As Calcul = db.CalculITK.Where(Function(calITK) calITK.Code_ITK = ViewModel.ITKEnCours.Code_itk And calITK.Code_user = CODE_TECHNICIEN_BASE And calITK.Code_region_user = CODE_REGION_BASE And calITK.No_ration = numration).Select(Function(calITK) calITK.CalculX).SingleOrDefault
                If Not (IsNothing(ration)) Then
                    Dim deja_charge As Boolean = False
                    ' Selects the listed ration whose Code_calcul matches. If several match, the
                    ' last one stays selected.
                    For Each element In cmbRation.ItemsSource
                        If element.Code_calcul = ration.Code_calcul Then
                            deja_charge = True
                            cmbRation.SelectedItem = element
                        End If
                    Next
                    ' A saved ration that is not in the list, such as one from another level or an
                    ' archived one, is appended so the record still shows it.
                    If deja_charge = False Then
                        Dim rationAdd As New Calcul
                        rationAdd.CopyFrom(ration)
                        Dim codeAgeInf As Integer
                        Dim codeAgeSup As Integer
                        Select Case numration
                            Case 2, 3
                                codeAgeInf = CODE_NIVEAU
                                codeAgeSup = 23
                            Case 4, 5
                                codeAgeInf = 31
                                codeAgeSup = 32
                            Case Else
                                codeAgeInf = 0
                                codeAgeSup = 0
                        End Select
                        ' Example: a slot-2 ration with Code_niveau 25 falls outside 22–23 and is
                        ' listed as "*" followed by its name; archived rations get the same
                        ' prefix.
                        If rationAdd.Code_niveau < codeAgeInf Or rationAdd.Code_niveau > codeAgeSup Or rationAdd.Archive = True Then
                            rationAdd.Nom = "*" + rationAdd.Nom
                        End If
                        Dim source As List(Of Calcul) = cmbRation.ItemsSource
                        If IsNothing(source) Then
                            source = New List(Of Calcul)
                        End If
                        source.Add(rationAdd)
                        cmbRation.ItemsSource = source
                        cmbRation.SelectedItem = rationAdd
                    End If
                End If
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
            ' The increment sits outside the Try, so a failure on one combo does not shift the
            ' ration numbers of the following combos.
            numration += 1
        Next
    End Sub

    ''' <summary>
    ''' charge les commentaires
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargeCommentaires()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Block numbers 1, 2 and 3 map to the birth, 6-month and calving text boxes, the same
            ' mapping AjouterCommentaires uses when saving.
            Dim commentairebloc0 As String = Me.ViewModel.ChargeCommentaires(NO_BLOC_GE_02MOIS)
            Dim commentairebloc1 As String = Me.ViewModel.ChargeCommentaires(NO_BLOC_GE_06MOIS)
            Dim commentairebloc4 As String = Me.ViewModel.ChargeCommentaires(NO_BLOC_GE_6VELAGE)
            Me.txt0_2MoisCommentaire.Text = commentairebloc0
            Me.txt6MoisCommentaire.Text = commentairebloc1
            Me.txtVelageCommentaire.Text = commentairebloc4
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#Region "control/Save"

    ''' <summary>
    ''' remplir les controles pour savoir si des changement ont lieu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemplirControleResultats()
        'Datagrid 6mois
        RemplirListeContorle(Of TableauRation)(dg6MoisFin.ItemsSource, controle6Mois)
        'Commentaire naissance
        Me.controle0_2MoisCommentaire = Me.txt0_2MoisCommentaire.Text()
        'Datagrid velage début
        RemplirListeContorle(Of TableauRation)(dgVelage.ItemsSource, controleVelage1)
        'Datagrid velage fin
        RemplirListeContorle(Of TableauRation)(dgVelage2.ItemsSource, controleVelage2)
        'Efficacité 6 mois
        RemplirListeContorle(Of ProduitEoliaITK)(opt6MoisEfficaciteRes.DataContext, controle6MoisEolia)
        'Efficacité velage
        RemplirListeContorle(Of ProduitEoliaITK)(optVelageEfficaciteRes.DataContext, controleVelageEolia)

        'Commentaire 6 mois
        Me.controle6MoisCommentaire = Me.txt6MoisCommentaire.Text()
        'Commentaire velage
        Me.controleVelageCommentaire = Me.txtVelageCommentaire.Text()
    End Sub

    ''' <summary>
    ''' Remplir les tableaux
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargeTableaux()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Table numbers 2, 3 and 4 identify the 6-month, calving-debut and calving-fin tables
            ' here, in AjouterQuantiteProduitsITK, and in UCListeProduitsValider's NoTableau.
            dg6MoisFin.ItemsSource = ViewModel.ChargeTableaux(CODE_ETAPE_GE_06MOIS, 2)
            ' Column headers and visibility are set from the record's ages before the rows are
            ' bound.
            ChargerGridVelage1()
            dgVelage.ItemsSource = ViewModel.ChargeTableaux(CODE_ETAPE_GE_6VELAGE, 3)
            ChargerGridVelage2()
            dgVelage2.ItemsSource = ViewModel.ChargeTableaux(CODE_ETAPE_GE_6VELAGE, 4)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' fonction lancée au changement de valeur dans les rations du tableau 6 mois
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemplirTableau6MoisFin()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Both 6-month rations, either of which may be Nothing, go to the ViewModel, which
            ' builds the rows of the 6-month table.
            Dim RationDebut As Calcul = Me.cbRation6MoisDebut.SelectedItem
            Dim RationFin As Calcul = Me.cbRation6MoisFin.SelectedItem
            dg6MoisFin.ItemsSource = ViewModel.RemplirTableau6MoisFin(RationDebut, RationFin)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' remplir le tableau velage debut
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemplirTableauVelageDebut()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim rationDebut As Calcul = Me.cbRationVelageDebut.SelectedItem
        If Not IsNothing(rationDebut) Then
            ' Reads .Value on both nullable fields. Callers reach this only after
            ' BtnSuivantClick's check or the selection handler have ensured both are set. The
            ' bounds 6 and 12 match ChargerGridVelage1's window.
            dgVelage.ItemsSource = ViewModel.RemplirTableauVelageDebut(rationDebut, ViewModel.ITKEnCours.Age_reference_1.Value, ViewModel.ITKEnCours.Pas_progression_1.Value, 6, 12)
        Else
            ' With no ration, the rows stay as they were and only the columns are refreshed.
            ChargerGridVelage1()
        End If
    End Sub

    ''' <summary>
    ''' remplir le tableau velage fin
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemplirTableauVelageFin()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim rationFin As Calcul = Me.cbRationVelageFin.SelectedItem
        If Not IsNothing(rationFin) Then
            ' The second calving table uses the same ViewModel builder with the 13–24 window used
            ' by ChargerGridVelage2.
            dgVelage2.ItemsSource = ViewModel.RemplirTableauVelageDebut(rationFin, ViewModel.ITKEnCours.Age_reference_2.Value, ViewModel.ITKEnCours.Pas_progression_2.Value, 13, 24)
        Else
            ChargerGridVelage2()
        End If
    End Sub

    ''' <summary>
    ''' remplir les controles pour savoir si des changement ont lieu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemplirControleParametrage()
        ' Takes the parametrage baseline: product lists, rations, ages and steps. BtnSuivantClick
        ' uses it to decide what to rebuild, and ModificationApportee uses it to decide whether to
        ' ask for a save.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'liste produit a 6 mois
        RemplirListeContorle(Of ProduitEolia)(lvEolia6Mois.ItemsSource, controleParam6MoisEolia)
        'liste produit velage
        RemplirListeContorle(Of ProduitEolia)(lvEoliaVelage.ItemsSource, controleParamVelageEolia)

        'la premiere commencer par le calcul
        Dim listeRations6Mois As New List(Of Calcul)
        ' Order debut then fin must match the list built in ModificationApportee and
        ' BtnSuivantClick for the comparison to line up.
        listeRations6Mois.Add(cbRation6MoisDebut.SelectedItem)
        listeRations6Mois.Add(cbRation6MoisFin.SelectedItem)
        RemplirListeContorle(Of Calcul)(listeRations6Mois, controleRations6Mois)
        'la premiere commencer par le calcul
        controleRationVelageDeb = New Calcul
        If Not IsNothing(cbRationVelageDebut.SelectedItem) Then
            controleRationVelageDeb.CopyFrom(cbRationVelageDebut.SelectedItem)
        Else
            controleRationVelageDeb = Nothing
        End If
        'la premiere commencer par le calcul
        controleRationVelageFin = New Calcul
        If Not IsNothing(cbRationVelageFin.SelectedItem) Then
            controleRationVelageFin.CopyFrom(cbRationVelageFin.SelectedItem)
        Else
            controleRationVelageFin = Nothing
        End If

        Dim listeAgeDeReference As New List(Of Nullable(Of Integer))
        ' SelectedItem is an Object. An empty combo converts to a Nullable without value, and a
        ' chosen age converts to its Integer.
        listeAgeDeReference.Add(cbAgeDeReferance1.SelectedItem)
        listeAgeDeReference.Add(cbAgeDeReferance2.SelectedItem)

        ' Rebuilt as a new list each time, so no earlier snapshot is kept.
        controleAgeReference = New List(Of Nullable(Of Integer))
        For Each ageRef As Nullable(Of Integer) In listeAgeDeReference
            Dim ageCopy As Nullable(Of Integer) = Nothing
            If Not IsNothing(ageRef) Then
                ageCopy = ageRef.Value
            End If
            controleAgeReference.Add(ageCopy)
        Next

        Dim listePasDeProgression As New List(Of Nullable(Of Single))
        listePasDeProgression.Add(cbPasDeProgression1.SelectedItem)
        listePasDeProgression.Add(cbPasDeProgression2.SelectedItem)

        controlePasProgression = New List(Of Nullable(Of Single))
        For Each pasProg As Nullable(Of Single) In listePasDeProgression
            Dim pasCopy As Nullable(Of Single) = Nothing
            If Not IsNothing(pasProg) Then
                pasCopy = pasProg.Value
            End If
            controlePasProgression.Add(pasCopy)
        Next

    End Sub

    ''' <summary>
    ''' fonction qui ajoute les commentaires
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AjouterCommentaires()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Writes each text box under its block number. ModifierCommentaires deletes the old
        ' comments first, so this only adds.
        Me.ViewModel.AjouterCommentaires(Me.txt0_2MoisCommentaire.Text, NO_BLOC_GE_02MOIS)
        Me.ViewModel.AjouterCommentaires(Me.txt6MoisCommentaire.Text, NO_BLOC_GE_06MOIS)
        Me.ViewModel.AjouterCommentaires(Me.txtVelageCommentaire.Text, NO_BLOC_GE_6VELAGE)
    End Sub

    ''' <summary>
    ''' fonction qui ajoute les produits Eolia
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AjouterProduitsEolia()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' On the parametrage screen the products come from the list views. On results they come
        ' from the efficacity controls, which carry per-product ITK data.
        If Me.EcranEnCours = Declarations.EtatEcran.ECRAN_PARAMETRAGE Then
            ' Lists and stage codes are paired by position: the first list goes with stage 13 and
            ' the second with stage 14.
            Me.ViewModel.AjouterProduitsEoliaParametrage(New List(Of List(Of ProduitEolia))(New List(Of ProduitEolia)() {lvEolia6Mois.ItemsSource, lvEoliaVelage.ItemsSource}), New List(Of Integer)(New Integer() {CODE_ETAPE_GE_06MOIS, CODE_ETAPE_GE_6VELAGE}))
        Else
            Me.ViewModel.AjouterProduitsEoliaResultats(New List(Of List(Of ProduitEoliaITK))(New List(Of ProduitEoliaITK)() {Me.opt6MoisEfficaciteRes.GetItems(), Me.optVelageEfficaciteRes.GetItems()}), New List(Of Integer)(New Integer() {CODE_ETAPE_GE_06MOIS, CODE_ETAPE_GE_6VELAGE}))
        End If
    End Sub

    ''' <summary>
    ''' fonction qui ajoute les calculs ITK
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AjouterCalculITK()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' All four combos are sent in slot order, including empty ones, with first ration
            ' number 2, matching what ChargeRationsEnregistrees reads back.
            ViewModel.AjouterCalculITK(New List(Of Calcul)(New Calcul() {cbRation6MoisDebut.SelectedItem, cbRation6MoisFin.SelectedItem, cbRationVelageDebut.SelectedItem, cbRationVelageFin.SelectedItem}), 2)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' On failure the pending inserts and deletes are discarded after the error is logged.
            DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' fonction qui ajoute les produits des tableaux
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AjouterQuantiteProduitsITK()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The last argument matches the number of quantity fields set for rows of that table
            ' in UCListeProduitsValider: 2 for the 6-month table and 5 for each calving table.
            Me.ViewModel.AjouterQuantiteProduitsITK(dg6MoisFin.ItemsSource, 2, 13, 2)
            Me.ViewModel.AjouterQuantiteProduitsITK(dgVelage.ItemsSource, 3, CODE_ETAPE_GE_6VELAGE, 5)
            Me.ViewModel.AjouterQuantiteProduitsITK(dgVelage2.ItemsSource, 4, CODE_ETAPE_GE_6VELAGE, 5)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try
    End Sub


    ''' <summary>
    ''' fonction qui modifie les commentaires
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModifierCommentaires()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Deletes and re-inserts rather than updating in place; each Modifier method below follows
        ' the same pattern.
        ITKViewModel.SupprimerCommentaires(ViewModel.ITKEnCours)
        AjouterCommentaires()
    End Sub

    ''' <summary>
    ''' fonction qui modifie les produits eolia
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModifierProduitsEolia()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ITKViewModel.SupprimerProduitsEolia(ViewModel.ITKEnCours)
        AjouterProduitsEolia()
    End Sub

    ''' <summary>
    ''' fonction qui supprime et insère à nouveau les calculs ITK
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModifierCalculITK()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ITKViewModel.SupprimerCalculITK(ViewModel.ITKEnCours)
        AjouterCalculITK()
    End Sub

    ''' <summary>
    ''' fonction qui supprime et insère à nouveau les produits ITK
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModifierQuantiteProduitsITK()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ITKViewModel.SupprimerQuantiteProduitsITK(ViewModel.ITKEnCours)
        AjouterQuantiteProduitsITK()
    End Sub

    ''' <summary>
    ''' fonctoin qui test si des modificaitons on été apporté au formulaire depuis le dernier enregistrement
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ModificationApportee() As Boolean
        ' Returns True at the first difference from the snapshots. The checks run in order:
        ' 6-month rations, calving rations, product lists, ages, steps, tables, efficacity
        ' controls, and then the three comments.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim modif As Boolean
        Dim listeRations6Mois As New List(Of Calcul)
        listeRations6Mois.Add(cbRation6MoisDebut.SelectedItem)
        listeRations6Mois.Add(cbRation6MoisFin.SelectedItem)
        If Not EstControleEgal(listeRations6Mois, controleRations6Mois) Then
            modif = True
        Else
            Dim listeRationVelage As New List(Of Calcul)
            listeRationVelage.Add(cbRationVelageDebut.SelectedItem)
            listeRationVelage.Add(cbRationVelageFin.SelectedItem)
            Dim controleRationVelage As New List(Of Calcul)
            controleRationVelage.Add(controleRationVelageDeb)
            controleRationVelage.Add(controleRationVelageFin)
            ' Both sides hold two entries; a Nothing snapshot stands for an empty combo.
            If Not EstControleEgal(listeRationVelage, controleRationVelage) Then
                modif = True
            ElseIf Not EstControleEgal(Of ProduitEolia)(lvEolia6Mois.ItemsSource, controleParam6MoisEolia) Then
                modif = True
            ElseIf Not EstControleEgal(Of ProduitEolia)(lvEoliaVelage.ItemsSource, controleParamVelageEolia) Then
                modif = True
            Else
                Dim listeAgeDeReference As New List(Of Nullable(Of Integer))
                listeAgeDeReference.Add(cbAgeDeReferance1.SelectedItem)
                listeAgeDeReference.Add(cbAgeDeReferance2.SelectedItem)
                ' List-level comparison first. The loop below then compares the values position by
                ' position where both sides have one.
                If Not EstListesEgales(Of Nullable(Of Integer))(listeAgeDeReference, controleAgeReference) Then
                    modif = True
                Else
                    Dim index As Integer = listeAgeDeReference.Count()
                    For i As Integer = 0 To index Step 1
                        Try
                            Dim aged As Nullable(Of Integer) = listeAgeDeReference.Item(i)
                            Dim agec As Nullable(Of Integer) = controleAgeReference.Item(i)
                            If aged.HasValue() And agec.HasValue() Then
                                If aged.Value <> agec.Value() Then
                                    modif = True
                                    Return modif
                                End If
                            End If
                        Catch
                        End Try

                    Next

                    Dim listePasProgression As New List(Of Nullable(Of Single))
                    listePasProgression.Add(cbPasDeProgression1.SelectedItem)
                    listePasProgression.Add(cbPasDeProgression2.SelectedItem)
                    If Not EstListesEgales(Of Nullable(Of Single))(listePasProgression, controlePasProgression) Then
                        modif = True
                    Else
                        Dim index2 As Integer = listePasProgression.Count()
                        For i As Integer = 0 To index2 Step 1
                            Try
                                Dim pasd As Nullable(Of Single) = listePasProgression.Item(i)
                                Dim pasc As Nullable(Of Single) = controlePasProgression.Item(i)
                                If pasd.HasValue() And pasc.HasValue() Then
                                    If pasd.Value <> pasc.Value() Then
                                        modif = True
                                        Return modif
                                    End If
                                End If
                            Catch
                            End Try

                        Next
                        ' Result tables are compared with the baseline from
                        ' RemplirControleResultats, which BtnSuivantClick takes again after
                        ' rebuilding tables. Regenerated rows alone therefore do not count as a
                        ' change.
                        If Not EstControleEgal(Of TableauRation)(dg6MoisFin.ItemsSource, controle6Mois) Then
                            modif = True
                        Else
                            If Not EstControleEgal(Of TableauRation)(dgVelage.ItemsSource, controleVelage1) Then
                                modif = True
                            Else
                                If Not EstControleEgal(Of TableauRation)(dgVelage2.ItemsSource, controleVelage2) Then
                                    modif = True
                                Else
                                    If Not EstControleEgal(Of ProduitEoliaITK)(Me.opt6MoisEfficaciteRes.DataContext, controle6MoisEolia) Then
                                        modif = True
                                    Else
                                        If Not EstControleEgal(Of ProduitEoliaITK)(Me.optVelageEfficaciteRes.DataContext, controleVelageEolia) Then
                                            modif = True
                                        Else
                                            ' String.Equals is ordinal and case-sensitive, so any
                                            ' edit to a comment counts, including a change of case
                                            ' only.
                                            If Not controle0_2MoisCommentaire.Equals(Me.txt0_2MoisCommentaire.Text()) Then
                                                modif = True
                                            Else
                                                If Not controle6MoisCommentaire.Equals(Me.txt6MoisCommentaire.Text()) Then
                                                    modif = True
                                                Else
                                                    If Not controleVelageCommentaire.Equals(Me.txtVelageCommentaire.Text()) Then
                                                        modif = True
                                                    Else
                                                        modif = False
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        End If

        Return modif
    End Function

    ''' <summary>
    ''' charger le nom de l'eleveur dans le bandeau
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargeNomEleveur()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Reads the breeder name through the record's EleveurX. It is called before the results
        ' screen is shown.
        lblNom.Text = ViewModel.ITKEnCours.EleveurX.Nom
    End Sub

#End Region

#Region "Enregistrement"

    ''' <summary>
    ''' Enregistre les résultats 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnregistrerResultats()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Creation and Clone both insert a new ITK with all its parts; Modification replaces each
        ' part through delete and re-add.
        If ITKState <> State.Modification Then
            ViewModel.AjouterITK()
            AjouterCommentaires()
            AjouterCalculITK()
            'on regarde les produits 6 mois 
            AjouterProduitsEolia()
            AjouterQuantiteProduitsITK()
        Else
            ViewModel.ModifierITK()
            ModifierCommentaires()
            ModifierCalculITK()
            'on regarde les produits 6 mois 
            ModifierProduitsEolia()
            ModifierQuantiteProduitsITK()
        End If
        ' After the first save the record exists, so further saves go through the Modifier branch.
        ITKState = State.Modification

        'remplir les controles pour la modification
        RemplirControleParametrage()
        RemplirControleResultats()

    End Sub

    ''' <summary>
    ''' Enregistre le paramétrage
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnregistrerParametrage()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Saves only the record, the rations and the product lists. Comments and table quantities
        ' are written only by EnregistrerResultats.
        If ITKState <> State.Modification Then
            ViewModel.AjouterITK()
            AjouterCalculITK()
            'on regarde les produits 6 mois 
            AjouterProduitsEolia()
        Else
            ViewModel.ModifierITK()
            ModifierCalculITK()
            'on regarde les produits 6 mois 
            ModifierProduitsEolia()
        End If
        ITKState = State.Modification

        'remplir les controles pour la modification
        RemplirControleParametrage()
        RemplirControleResultats()
    End Sub

#End Region

#Region "Bandeau"

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Suivant
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub BtnSuivantClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'verification 
        If Not IsNothing(cbAgeDeReferance1.SelectedItem) And IsNothing(cbPasDeProgression1.SelectedItem) _
            Or Not IsNothing(cbPasDeProgression1.SelectedItem) And IsNothing(cbAgeDeReferance1.SelectedItem) _
            Or Not IsNothing(cbRationVelageDebut.SelectedItem) And (IsNothing(cbAgeDeReferance1.SelectedItem) Or IsNothing(cbPasDeProgression1.SelectedItem)) Then
            MessageBox.Show(Traduire("Choisissez âge de référence et pas de progression pour la ration 6 - 12 mois !", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE)
        ElseIf Not IsNothing(cbAgeDeReferance2.SelectedItem) And IsNothing(cbPasDeProgression2.SelectedItem) _
            Or Not IsNothing(cbPasDeProgression2.SelectedItem) And IsNothing(cbAgeDeReferance2.SelectedItem) _
            Or Not IsNothing(cbRationVelageFin.SelectedItem) And (IsNothing(cbAgeDeReferance2.SelectedItem) Or IsNothing(cbPasDeProgression2.SelectedItem)) Then
            MessageBox.Show(Traduire("Choisissez âge de référence et pas de progression pour la ration 12 mois - vêlage !", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE)
        Else
            ' The efficacity control is re-initialised only when the product list differs from the
            ' snapshot or its item count differs. Otherwise its entered values are kept. With no
            ' snapshot it is always initialised.
            If Not IsNothing(controleParam6MoisEolia) Then
                If Not EstControleEgal(Of ProduitEolia)(lvEolia6Mois.ItemsSource, controleParam6MoisEolia) _
                Or lvEolia6Mois.Items.Count <> opt6MoisEfficaciteRes.GetItems.Count Then
                    opt6MoisEfficaciteRes.Init(lvEolia6Mois.ItemsSource, CODE_ETAPE_GE_06MOIS, 1, Me.ViewModel.ITKEnCours)
                End If
            Else
                opt6MoisEfficaciteRes.Init(lvEolia6Mois.ItemsSource, CODE_ETAPE_GE_06MOIS, 1, Me.ViewModel.ITKEnCours)
            End If
            If Not IsNothing(controleParamVelageEolia) Then
                If Not EstControleEgal(Of ProduitEolia)(lvEoliaVelage.ItemsSource, controleParamVelageEolia) _
                Or lvEoliaVelage.Items.Count <> optVelageEfficaciteRes.GetItems.Count Then
                    optVelageEfficaciteRes.Init(lvEoliaVelage.ItemsSource, CODE_ETAPE_GE_6VELAGE, 2, Me.ViewModel.ITKEnCours)
                End If
            Else
                optVelageEfficaciteRes.Init(lvEoliaVelage.ItemsSource, CODE_ETAPE_GE_6VELAGE, 2, Me.ViewModel.ITKEnCours)
            End If
            '6 mois

            If Not IsNothing(Me.controleRations6Mois) AndAlso Not IsNothing(dg6MoisFin.ItemsSource) Then
                Dim listeRecupRations6Mois As New List(Of Calcul)
                listeRecupRations6Mois.Add(Me.cbRation6MoisDebut.SelectedItem)
                listeRecupRations6Mois.Add(Me.cbRation6MoisFin.SelectedItem)
                If Not EstControleEgal(Of Calcul)(listeRecupRations6Mois, controleRations6Mois) Then
                    RemplirTableau6MoisFin()
                End If
            Else
                RemplirTableau6MoisFin()
            End If

            'Velage Début
            If Not IsNothing(controleRationVelageDeb) AndAlso Not IsNothing(dgVelage.ItemsSource) Then
                If Not EstClassEgal(cbRationVelageDebut.SelectedItem, controleRationVelageDeb) Or PasChanged1 Then
                    dgVelage.ItemsSource = Nothing
                    RemplirTableauVelageDebut()
                    ChargerGridVelage1()
                    PasChanged1 = False
                End If
            Else
                ' Without a snapshot or table: a pending age/step change first clears rows and
                ' columns, then the table is filled if a ration is chosen, otherwise only the
                ' columns are set.
                If PasChanged1 Then
                    dgVelage.ItemsSource = Nothing
                    ChargerGridVelage1()
                    PasChanged1 = False
                End If
                If IsNothing(cbRationVelageDebut.SelectedItem) Then
                    ChargerGridVelage1()
                Else
                    'remplir tableau velage debut
                    RemplirTableauVelageDebut()
                End If
            End If

            ' Same logic for the second calving table, using PasChanged2 and the 13–24 window.
            If Not IsNothing(controleRationVelageFin) AndAlso Not IsNothing(dgVelage2.ItemsSource) Then
                If Not EstClassEgal(cbRationVelageFin.SelectedItem, controleRationVelageFin) Or PasChanged2 Then
                    dgVelage2.ItemsSource = Nothing
                    RemplirTableauVelageFin()
                    ChargerGridVelage2()
                    PasChanged2 = False
                End If
            Else
                If PasChanged2 Then
                    dgVelage2.ItemsSource = Nothing
                    ChargerGridVelage2()
                    PasChanged2 = False
                End If
                If IsNothing(cbRationVelageFin.SelectedItem) Then
                    ChargerGridVelage2()
                Else
                    'remplir tableau velage fin
                    RemplirTableauVelageFin()
                End If
            End If


            ChargeNomEleveur()
            ' The results baseline is taken from the rebuilt tables, so only edits made on the
            ' results screen count as results changes.
            RemplirControleResultats()
            AfficherEcran(EtatEcran.ECRAN_RESULTATS)
        End If
    End Sub

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Précédent
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub BtnPrecedentClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnPrecedentClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Only switches screens. Values on the results screen stay as they are until
        ' BtnSuivantClick decides to rebuild them.
        AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)
    End Sub

    Private Sub LayoutRootResultatsIsEnabledChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles LayoutRootResultats.IsEnabledChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' UnenabledBorder is shown while a layout root is disabled, as when ucListeProduits is
        ' open, and hidden again when it is re-enabled.
        If LayoutRootResultats.IsEnabled Then
            UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Else
            UnenabledBorder.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    Private Sub LayoutRootParametrageIsEnabledChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles LayoutRootParametrage.IsEnabledChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If LayoutRootParametrage.IsEnabled Then
            UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Else
            UnenabledBorder.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Sauvegarder
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub BtnSauvegarderClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Opens the name panel. The actual save happens in UCSasieNomValider once the user
        ' confirms.
        ucSaisieNom.Init(ViewModel.ITKEnCours, ITKState)
        ucSaisieNom.Visibility = Windows.Visibility.Visible
        UnenabledBorder.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Abandonne
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Function BtnAbandonneClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        ' Returns True when the page may close. It is called by the Close button and, with sender
        ' Me, by GEClosing.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not AbandonnerRoadBook Then
            If ModificationApportee() Then
                'Voulez-vous enregistrer les changements effectués ?
                Dim nbi As Integer = FunctionsApplication.MsgBox(Traduire("Voulez-vous enregistrer les changements effectués ? ", False, False, ""), MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, Nothing)
                ' 6 and 2 are the MsgBoxResult values for Yes and Cancel. Yes opens the name panel
                ' and Cancel does nothing; both return False, and GEClosing then cancels the window
                ' close. No falls through and closes without saving.
                If nbi = 6 Then
                    BtnSauvegarderClick(sender, New System.Windows.RoutedEventArgs())
                    Return False
                ElseIf nbi = 2 Then
                    Return False
                End If
            End If
            ' Refreshes the parent's ITK list before leaving, whether or not anything was saved.
            ParentPage.ChargerListeITK()

            ' Only the Close button closes the window here. When called from GEClosing the window
            ' is already closing, so it just returns True.
            If sender.Equals(ucBandeauButtons.btnFermer) Then
                ' Set before Close so the Closing event raised by Close skips the save question.
                AbandonnerRoadBook = True
                Dim win As System.Windows.Window = Me.Parent
                win.Close()
                Return True
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

#End Region

#Region "ucListeProduits"

    ''' <summary>
    '''  Evènement lors d'un clic sur le bouton Creer
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub BtnCreerClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Opens the product list in ITK-choice mode and disables the parametrage screen while it
        ' is shown.
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootParametrage.IsEnabled = False
        ucListeProduits.LoadListITK(ViewModel.ITKEnCours)
    End Sub

#Region "ucChoixProduitEolia"

    ''' <summary>
    '''  Evènement lors d'un clic gauche sur lvEolia6Mois
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">MouseButtonEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub LvEolia6MoisMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvEolia6Mois.MouseUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The chooser receives the current list and stage code. noBloc tells
        ' UCChoixProduitEoliaValider which list view gets the result.
        ucChoixProduitEolia.Init(lvEolia6Mois.ItemsSource, CODE_ETAPE_GE_06MOIS)
        ucChoixProduitEolia.noBloc = 1
        UnenabledBorder.Visibility = Windows.Visibility.Visible
        ucChoixProduitEolia.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    '''  Evènement lors d'un clic gauche sur lvEoliaVelage
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">MouseButtonEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub LvEoliaVelageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvEoliaVelage.MouseUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucChoixProduitEolia.Init(lvEoliaVelage.ItemsSource, CODE_ETAPE_GE_6VELAGE)
        ucChoixProduitEolia.noBloc = 2
        UnenabledBorder.Visibility = Windows.Visibility.Visible
        ucChoixProduitEolia.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Fermer
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">EventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub UCChoixProduitEoliaFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucChoixProduitEolia.Fermer
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Valider
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">EventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub UCChoixProduitEoliaValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucChoixProduitEolia.Valider
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        'changement du produit
        If ucChoixProduitEolia.noBloc = 1 Then
            '6 mois
            lvEolia6Mois.ItemsSource = Nothing
            lvEolia6Mois.ItemsSource = ucChoixProduitEolia.listeResultats
        Else
            'vêlage
            lvEoliaVelage.ItemsSource = Nothing
            lvEoliaVelage.ItemsSource = ucChoixProduitEolia.listeResultats
        End If

    End Sub

#End Region

#Region "ucListeProduits"

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Fermer
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">EventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub UCListeProduitsFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucListeProduits.Fermer
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        ' Both roots are re-enabled because the panel may have been opened from either screen.
        LayoutRootParametrage.IsEnabled = True
        LayoutRootResultats.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Evènement lors d'un clic sur le bouton Valider
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">EventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub UCListeProduitsValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucListeProduits.Valider
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        LayoutRootParametrage.IsEnabled = True

        ' On the parametrage screen the panel returns an ITK, and the page is re-initialised as a
        ' clone of it. On the results screen it returns a product to add to a table.
        Select Case EcranEnCours
            Case EtatEcran.ECRAN_PARAMETRAGE
                ' Race comes from the chosen ITK and the atelier is fixed to 2. Init then rebuilds
                ' every list for that race.
                Dim raceChoisie As Race = RaceViewModel.GetElementByCode(ucListeProduits.resultatITK.Code_race.Value)
                Dim atelierChoisi As Atelier = AtelierViewModel.GetElementByCode(CODE_ATELIER_GE)
                Init(raceChoisie, atelierChoisi, ucListeProduits.resultatITK, State.Clone, ParentPage)
            Case Else
                ' NoTableau is the table number passed to LoadListProduits by the double-click
                ' handlers: 2, 3 or 4.
                Select Case ucListeProduits.NoTableau
                    Case 2
                        ' New rows start with empty quantities. The 6-month table uses two
                        ' quantity fields and the calving tables use five.
                        Dim elementAjoute6Mois As New TableauRation With {
                            .Code_produit = ucListeProduits.resultatProduit.Code_produit,
                            .Produit = ucListeProduits.resultatProduit,
                            .Quantite1 = Nothing,
                            .Quantite2 = Nothing
                        }
                        Dim list6Mois As New List(Of TableauRation)
                        If Not IsNothing(dg6MoisFin.ItemsSource) AndAlso dg6MoisFin.Items.Count > 0 Then
                            list6Mois = dg6MoisFin.ItemsSource
                            ' AddNewItem's result is copied into a new List, so the grid receives
                            ' a different instance and shows the new row.
                            dg6MoisFin.ItemsSource = AddNewItem(Of TableauRation)(list6Mois, elementAjoute6Mois).ToList()
                        Else
                            ' An empty or unbound grid gets a fresh list holding just the new row.
                            list6Mois.Add(elementAjoute6Mois)
                            dg6MoisFin.ItemsSource = list6Mois
                        End If
                    Case 3
                        Dim elementAjouteVelage1 As New TableauRation With {
                            .Code_produit = ucListeProduits.resultatProduit.Code_produit,
                            .Produit = ucListeProduits.resultatProduit,
                            .Quantite1 = Nothing,
                            .Quantite2 = Nothing,
                            .Quantite3 = Nothing,
                            .Quantite4 = Nothing,
                            .Quantite5 = Nothing
                        }
                        Dim listVelage1 As New List(Of TableauRation)
                        If Not IsNothing(dgVelage.ItemsSource) AndAlso dgVelage.Items.Count > 0 Then
                            listVelage1 = dgVelage.ItemsSource
                            dgVelage.ItemsSource = AddNewItem(Of TableauRation)(listVelage1, elementAjouteVelage1).ToList()
                        Else
                            listVelage1.Add(elementAjouteVelage1)
                            dgVelage.ItemsSource = listVelage1
                        End If
                    Case 4
                        Dim elementAjouteVelage2 As New TableauRation With {
                            .Code_produit = ucListeProduits.resultatProduit.Code_produit,
                            .Produit = ucListeProduits.resultatProduit,
                            .Quantite1 = Nothing,
                            .Quantite2 = Nothing,
                            .Quantite3 = Nothing,
                            .Quantite4 = Nothing,
                            .Quantite5 = Nothing
                        }
                        Dim listVelage2 As New List(Of TableauRation)
                        If Not IsNothing(dgVelage2.ItemsSource) AndAlso dgVelage2.Items.Count > 0 Then
                            listVelage2 = dgVelage2.ItemsSource
                            dgVelage2.ItemsSource = AddNewItem(Of TableauRation)(listVelage2, elementAjouteVelage2).ToList()
                        Else
                            listVelage2.Add(elementAjouteVelage2)
                            dgVelage2.ItemsSource = listVelage2
                        End If
                End Select
        End Select
        LayoutRootResultats.IsEnabled = True
    End Sub

#End Region

#Region "Datagrid"

    ''' <summary>
    ''' Evènement lorsque l'on double-clique sur le tableau 6 mois
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">MouseButtonEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub Dg6MoisFinMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dg6MoisFin.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False
        ' Passes the table number and its current rows. UCListeProduitsValider later uses the
        ' returned NoTableau to add the chosen product to the matching grid.
        ucListeProduits.LoadListProduits(2, ViewModel.ITKEnCours, dg6MoisFin.ItemsSource)
    End Sub

    ''' <summary>
    ''' Evènement lorsque l'on double-clique sur le tableau vêlage début
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">MouseButtonEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub DgTariDebutMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgVelage.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False
        ucListeProduits.LoadListProduits(3, ViewModel.ITKEnCours, dgVelage.ItemsSource)
    End Sub

    ''' <summary>
    ''' Evènement lorsque l'on double-clique sur le tableau vêlage fin
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">MouseButtonEventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub DgTariFinMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgVelage2.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False
        ucListeProduits.LoadListProduits(4, ViewModel.ITKEnCours, dgVelage2.ItemsSource)
    End Sub

#End Region

#End Region

#Region "ucSasieNom"

    ''' <summary>
    ''' Evènement lorsque l'on veut annuler la sauvegarde
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">EventArgs</param>
    ''' <types>Evènements</types>
    Private Sub UCSasieNomFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucSaisieNom.Fermer
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucSaisieNom.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Evènement lorsque l'on valide la sauvegarde
    ''' </summary>
    ''' <param name="sender">object</param>
    ''' <param name="e">EventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub UCSasieNomValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucSaisieNom.Valider
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        ucSaisieNom.Visibility = Windows.Visibility.Collapsed
        ' The screen shown when the name is confirmed decides what is saved. Saving from
        ' parametrage leaves comments and quantities unsaved.
        If EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
            EnregistrerParametrage()
        Else
            EnregistrerResultats()
        End If
    End Sub

#End Region

#Region "Parametrage"

    ''' <summary>
    ''' fonction qui effectue la copie de la ration
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnMilToDebClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles btnMilToDeb.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The first argument is the source and the second the target, so this copies the 6-month
        ' fin ration into debut.
        CopierRation(Me.cbRation6MoisFin, Me.cbRation6MoisDebut)
    End Sub

    ''' <summary>
    ''' fonction qui effectue la copie de la ration
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnDebToMilClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles btnDebToMil.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(Me.cbRation6MoisDebut, Me.cbRation6MoisFin)
    End Sub

    ''' <summary>
    ''' fonction qui effectue la copie de la ration
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFinToDebClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles btnFinToDeb.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(Me.cbRationVelageFin, Me.cbRationVelageDebut)
    End Sub

    ''' <summary>
    ''' fonction qui effectue la copie de la ration
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnDebToFinClick(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles btnDebToFin.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(Me.cbRationVelageDebut, Me.cbRationVelageFin)
    End Sub

#End Region

    ''' <summary>
    ''' Evènement lors de l'affichage des commentaires
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">EventArgs</param>
    ''' <types></types>
    ''' <date>07/09/2010</date>
    Private Sub AfficherCommentaires(ByVal sender As Object, ByVal e As EventArgs) Handles opt6MoisEfficaciteRes.AfficherCommentaires, optVelageEfficaciteRes.AfficherCommentaires
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Disables the whole page while an efficacity control shows its comments;
        ' CacherCommentaires re-enables it.
        Me.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Evènement lorsqu'on cache les commentaires
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">EventArgs</param>
    ''' <types>Evènements</types>
    ''' <date>07/09/2010</date>
    Private Sub CacherCommentaires(ByVal sender As Object, ByVal e As EventArgs) Handles opt6MoisEfficaciteRes.CacherCommentaires, optVelageEfficaciteRes.CacherCommentaires
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.IsEnabled = True
    End Sub

    Private Sub CbxRationKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cbRation6MoisDebut.KeyUp, cbRation6MoisFin.KeyUp, cbRationVelageDebut.KeyUp, cbRationVelageFin.KeyUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Delete is the only way to empty a ration combo. An empty slot is saved as Nothing by
        ' AjouterCalculITK and makes BtnSuivantClick skip that table.
        If e.Key = Key.Delete Then
            CType(sender, ComboBox).SelectedItem = Nothing
        End If
    End Sub

#Region "Affiche/cache les composants"

    ''' <summary>
    ''' configure l'affichage de l'écran
    ''' </summary>
    ''' <param name="newEcran"></param>
    ''' <remarks></remarks>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' EcranEnCours must change together with visibility, because saving and
        ' UCListeProduitsValider branch on it.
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


    ''' <summary>
    ''' met à jour le bandeau de boutons
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The band shows the buttons for the current screen; the other two arguments are fixed
        ' values.
        Me.ucBandeauButtons.MiseAJourAffichageBoutonAction(Me.EcranEnCours, -1, Declarations.Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' fonction qui change le theme si une génisse de boucherie
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChangerTheme()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Race code 11 gets one palette and logo, and every other race gets the other. The colours
        ' are written into the brushes found from the page, so controls bound to them change in
        ' place.
        If ViewModel.ITKEnCours.Code_race = CODE_RACE_LAITIERE Then
            CType(Me.FindResource("MainColor"), SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorVacheItineraires"), SolidColorBrush).Color
            CType(Me.FindResource("BackgroundClair"), SolidColorBrush).Color = CType(Application.Current.FindResource("BackgroundVacheItinerairesClair"), SolidColorBrush).Color
            CType(Me.FindResource("BackgroundFonce"), SolidColorBrush).Color = CType(Application.Current.FindResource("BackgroundVacheItinerairesFonce"), SolidColorBrush).Color
            CType(Me.FindResource("Foreground"), SolidColorBrush).Color = CType(Application.Current.FindResource("ForegroundVacheItineraires"), SolidColorBrush).Color
            imgBandeau.Source = LoadImageFromFile("/Images/Logos/VL.png")
        Else
            CType(Me.FindResource("MainColor"), SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorBovinItineraires"), SolidColorBrush).Color
            CType(Me.FindResource("BackgroundClair"), SolidColorBrush).Color = CType(Application.Current.FindResource("BackgroundBovinItinerairesClair"), SolidColorBrush).Color
            CType(Me.FindResource("BackgroundFonce"), SolidColorBrush).Color = CType(Application.Current.FindResource("BackgroundBovinItinerairesFonce"), SolidColorBrush).Color
            CType(Me.FindResource("Foreground"), SolidColorBrush).Color = CType(Application.Current.FindResource("ForegroundBovinItineraires"), SolidColorBrush).Color
            imgBandeau.Source = LoadImageFromFile("/Images/Logos/JB.jpg")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Runs only after GenisseDElevageLoaded has assigned win. Before that the WithEvents field is
    ''' Nothing and no Closing handler is attached.
    ''' </summary>
    Private Sub GEClosing(sender As Object, e As CancelEventArgs) Handles win.Closing
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The window's Closing event runs the same check as the Close button. The close is
        ' cancelled when the user chooses Yes or Cancel.
        If Not AbandonnerRoadBook Then
            If Not BtnAbandonneClick(Me, New System.Windows.RoutedEventArgs()) Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub GenisseDElevageLoaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The page's Parent is taken as the hosting Window. Assigning the WithEvents field
        ' attaches GEClosing to it.
        win = Me.Parent
    End Sub

    Private Sub ChargerAffichageSociete()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Presentation codes 1 and 2 use fixed images. Any other code looks for a company logo
        ' file in REP_INI, first as .BMP and then as .jpg.
        Select Case GestionInterfaces.ApplicationJalveLio.Code_presentation
            Case 1
                imgCynobex.Source = LoadImageFromFile("/Images/CYNOBEX-nouveau.jpg")
                imgIdeal.Source = LoadImageFromFile("/Images/Logos/IDEAL 02.jpg")
                imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                imgSaphirTarie.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                imgCarreSyvatro.Visibility = Windows.Visibility.Collapsed
            Case 2
                imgCynobex.Source = LoadImageFromFile("/Images/SYVATRO.png")
                imgIdeal.Source = LoadImageFromFile("/Images/Logos/PIC_vigal_system.jpg")
                imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                imgSaphirTarie.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                imgCarreSyvatro.Visibility = Windows.Visibility.Visible
            Case Else
                If Dir(REP_INI & "\" & LOGO_SOCIETE & ".BMP") <> "" Then
                    imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".BMP")
                Else
                    If Dir(REP_INI & "\" & LOGO_SOCIETE & ".jpg") <> "" Then
                        imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".JPG")
                    Else
                        ' When no logo file is found, the logo image is hidden and the square
                        ' image is shown instead.
                        imgCynobex.Visibility = Windows.Visibility.Collapsed
                        imgCarreSyvatro.Visibility = Windows.Visibility.Visible
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Fonction qui lance l'impression
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnImprimerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Copies what is on screen into the record before printing: efficacity items, the three
        ' comments in block order, and the three DataGrid controls themselves. Printing therefore
        ' reflects unsaved edits.
        ViewModel.ITKEnCours.ListeProduitsEolia = New List(Of List(Of ProduitEoliaITK))()
        ViewModel.ITKEnCours.ListeProduitsEolia.Add(opt6MoisEfficaciteRes.GetItems)
        ViewModel.ITKEnCours.ListeProduitsEolia.Add(optVelageEfficaciteRes.GetItems)
        ViewModel.ITKEnCours.ListeCommentaires = New List(Of String)
        ViewModel.ITKEnCours.ListeCommentaires.Add(Me.txt0_2MoisCommentaire.Text)
        ViewModel.ITKEnCours.ListeCommentaires.Add(txt6MoisCommentaire.Text)
        ViewModel.ITKEnCours.ListeCommentaires.Add(txtVelageCommentaire.Text)
        ViewModel.ITKEnCours.ListeTableaux = New List(Of DataGrid)
        ViewModel.ITKEnCours.ListeTableaux.Add(dg6MoisFin)
        ViewModel.ITKEnCours.ListeTableaux.Add(dgVelage)
        ViewModel.ITKEnCours.ListeTableaux.Add(dgVelage2)
        Dim impression As New ImpressionITK
        impression.SetITK(ViewModel.ITKEnCours)
        impression.Imprimer("", True)
    End Sub

End Class
End Namespace
