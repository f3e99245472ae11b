Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Itineraires

Partial Public Class VacheLaitiere

#Region "Constantes"

    Private Const CODE_VL_TARISSEMENT As Integer = 1
    Private Const CODE_VL_DEBUT As Integer = 2
    Private Const CODE_VL_MILIEU As Integer = 3
    Private Const CODE_VL_ROBOT As Integer = 51
    Private Const CODE_VL_FIN As Integer = 4
    Private Const CODE_VA_LACTATION As Integer = 31
    Private Const CODE_VA_GESTATION As Integer = 30
    Private Const CODE_ATELIER_VL As Integer = 1
    Private Const CODE_ATELIER_VA As Integer = 6
    Private Const CODE_TYPE_ITK_VL As Integer = 4
    Private Const CODE_TYPE_ITK_VA As Integer = 5
    Private Const CODE_ETAPE_VL_LACTATION As Integer = 9
    Private Const CODE_ETAPE_VL_TARISSEMENT As Integer = 10
    Private Const CODE_ETAPE_VA_LACTATION As Integer = 11
    Private Const CODE_ETAPE_VA_GESTATION As Integer = 12
    ''' <summary>
    ''' The tarissement Fin block has no constant. The literal 3 is used for it in ChargeTableaux
    ''' and AjouterQuantiteProduitsITK.
    ''' </summary>
    Private Const NO_BLOC_LACTATION As Integer = 1
    Private Const NO_BLOC_TARISSEMENT As Integer = 2

#End Region

#Region "Attributs"

    Private WithEvents win As Window

    ''' <summary>
    ''' Set once the close has been handled, so BtnAbandonneClick and VLClosing do not prompt again.
    ''' </summary>
    Private AbandonnerRoadBook As Boolean = False
    Private EcranEnCours As EtatEcran
    Public ITKState As State
    Private VachesLaitieres As Boolean
    ''' <summary>
    ''' Declared without a type, so ChargerListeITK is called on it late-bound.
    ''' </summary>
    Public ParentPage

    ' Type Animal en cours
    Private CodeEtape1 As Integer
    Private CodeEtape2 As Integer

    'Contoles permettant de savoir si des changements ont été effectués dans le résultats
    Private controleLactation As New List(Of TableauRation)
    Private controleTarie1 As New List(Of TableauRation)
    Private controleTarie2 As New List(Of TableauRation)
    Private controleLactEolia As List(Of ProduitEoliaITK)
    Private controleTarieEolia As List(Of ProduitEoliaITK)
    Private contoleLactCommentaire As String
    Private contorleTarieCommentaire As String

    'Contoles permettant de savoir si des changements ont été effectués dans le paramétrage
    Private controleRationsLactation As List(Of Calcul)
    Private controleRationTarieDeb As Calcul
    Private controleRationTarieFin As Calcul
    Private controleParamLactEolia As List(Of ProduitEolia)
    Private controleParamTarieEolia As List(Of ProduitEolia)

    'Contoles permettant de savoir si des changements ont été effectués dans le paramétrage lors d'une MAJ
    Private controleRationsLactationMAJ As List(Of Calcul)
    Private controleRationTarieDebMAJ As Calcul
    Private controleRationTarieFinMAJ As Calcul
    Private controleParamLactEoliaMAJ As List(Of ProduitEolia)
    Private controleParamTarieEoliaMAJ As List(Of ProduitEolia)

    Private ViewModel As New VacheLaitiereViewModel

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Le constructeur par défaut
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        TraduireForm(Me)

        'Initialisation de la barre de bouton
        ucBandeauButtons.InitITK()

        ' Initialisation des écrans
        LayoutRootResultats.Visibility = Visibility.Collapsed
        ' The button bar is initialised before AfficherEcran below, which updates it.
        LayoutRootParametrage.Visibility = Visibility.Visible

        ' Placement des defaultpopup
        ucListeProduits.VerticalAlignment = Windows.VerticalAlignment.Center
        ucListeProduits.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ucChoixProduitEolia.VerticalAlignment = Windows.VerticalAlignment.Center
        ucChoixProduitEolia.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ucSasieNom.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ucSasieNom.VerticalAlignment = Windows.VerticalAlignment.Center

        ' Cache les defaultpopup
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        ucSasieNom.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Visibility.Collapsed

        ' Configurations des boutons en haut a droite

        AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)

    End Sub

    ''' <summary>
    ''' Appelé depuis la page itineraires, Initialise cette page à la création 
    ''' ou à l'ouverture d'un itk
    ''' </summary>
    ''' <param name="newITK"></param>
    ''' <param name="newState"></param>
    ''' <remarks></remarks>
    Public Sub Init(newITK As ITK, newState As State, pageEleveur As Object)

        ' Called for a new, opened or duplicated ITK, and again with State.Clone from
        ' UCListeProduitsValider. The screen switches to the results only when saved results
        ' exist.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Charge l'affichage en fonction de la societe
        ChargerAffichageSociete()

        'Initialisation du state
        ITKState = newState
        ParentPage = pageEleveur

        ' Chargement de la base
        If Not newState = State.Clone Then
            ViewModel.OpenITK(newITK)
        Else
            ViewModel.CloneITK(newITK)
        End If

        ' Récuperation du type d'ITK
        If ViewModel.ITKEnCours.Code_type_itk = CODE_TYPE_ITK_VL Then
            ' Read from ITKEnCours, so this must come after OpenITK or CloneITK. Everything below
            ' depends on it.
            VachesLaitieres = True
        Else
            VachesLaitieres = False
            grpTariePar.Header = "GESTATION"
            grpTarieRes.Header = "GESTATION"
        End If

        ' Changement du thème de l'itk
        If Not newState = State.Clone Then
            ' Skipped on a clone, so the colours and hidden columns stay as they already are on
            ' this page.
            ChangerTheme()
        End If

        ' Détermine les etapes pour vl et va
        If VachesLaitieres Then
            ' The steps chosen here feed the Eolia lists, the efficiency options and every save,
            ' so they must be set before any of these is loaded.
            CodeEtape1 = CODE_ETAPE_VL_LACTATION
            CodeEtape2 = CODE_ETAPE_VL_TARISSEMENT
        Else
            CodeEtape1 = CODE_ETAPE_VA_LACTATION
            CodeEtape2 = CODE_ETAPE_VA_GESTATION
        End If

        ' Création et chargement des uc choix produits eolia (uniquement pour vl)
        If ITKState = State.Creation Then
            InitialiserListesEolia()
        Else
            ChargerListesEolia()
        End If

        ' Charge les rations dans les combobox
        InitialiserListeRationLactation()
        InitialiserListeRationTarissement()

        'Remplissage des combo boxes lactation et tarissement si modif ou duplication, arrivage sur les resultats si rations déjà créées
        If ITKState <> State.Creation Then

            ChargeRationsEnregistrees()
            ChargerListesEolia()

            ' Charge les résultats éolia
            If ViewModel.EstResultatsSauvegardes Then

                optLactEfficaciteRes.Load(ViewModel.ITKEnCours.Code_itk, CodeEtape1, NO_BLOC_LACTATION, ViewModel.ITKEnCours)
                optTariEfficaciteRes.Load(ViewModel.ITKEnCours.Code_itk, CodeEtape2, NO_BLOC_TARISSEMENT, ViewModel.ITKEnCours)
                ' Charge les commentaires
                ChargeCommentaires()
                ' Charge les tableu de repartition de ration
                ChargeTableaux()
                ' Charge Nom Eleveur pour les résultats
                ChargeNomEleveur()
                RemplirControleResultats()

                AfficherEcran(EtatEcran.ECRAN_RESULTATS)

            End If

        End If


        ' enregistrer le controle à postériori
        ' eviter un chargement remplissage à postériori si des données sont chargées
        ' si le controle est déjà remplis => données chargés

        RemplirControleParametrage()
        ' Taken last, after every table, list and comment has been filled, so that
        ' ModificationApportee compares against what was loaded and not against empty controls. It
        ' also sets the comment snapshots on which ModificationApportee calls Equals.
        RemplirControleResultats()

    End Sub

    ''' <summary>
    ''' Initialisation des listes avec les produits eolia
    ''' </summary>
    Private Sub InitialiserListesEolia()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' Création des listes avec les produits eolia
            lvEoliaLact.ItemsSource = ViewModel.InitialiserListesEolia(CodeEtape1)

            ' Création des listes avec les produits eolia
            lvEoliaTarie.ItemsSource = ViewModel.InitialiserListesEolia(CodeEtape2)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Chargement des listes avec les produits eolia
    ''' </summary>
    Private Sub ChargerListesEolia()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            lvEoliaLact.ItemsSource = ViewModel.ChargerListesEolia(CodeEtape1)
            lvEoliaTarie.ItemsSource = ViewModel.ChargerListesEolia(CodeEtape2)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Initialisation des listes avec les rations lactation
    ''' </summary>
    Private Sub InitialiserListeRationLactation()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            ' Charge les rations dans les combobox
            If VachesLaitieres Then
                cbRationLactationDebut.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_VL_DEBUT}))
                ' The Milieu list accepts both CODE_VL_MILIEU and CODE_VL_ROBOT rations.
                cbRationLactationMilieu.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_VL_MILIEU, CODE_VL_ROBOT}))
                cbRationLactationFin.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_VL_FIN}))
            Else
                ' For VA only the Debut combo is filled. Milieu and Fin keep no ItemsSource.
                cbRationLactationDebut.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_VA_LACTATION}))
            End If

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Initialisation des listes avec les rations tarissement
    ''' </summary>
    Private Sub InitialiserListeRationTarissement()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            If VachesLaitieres Then
                cbRationTarissementDebut.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_VL_TARISSEMENT}))
                ' Both tarissement combos draw from the same production code.
                cbRationTarissementFin.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_VL_TARISSEMENT}))
            Else
                ' For VA the tarissement Fin combo keeps no ItemsSource.
                cbRationTarissementDebut.ItemsSource = ViewModel.InitialiserListeRation(New List(Of Integer)(New Integer() {CODE_VA_GESTATION}))
            End If

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Charge les rations enregistrees
    ''' </summary>
    Private Sub ChargeRationsEnregistrees()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' noRation follows the order of the combo list below: 1 to 3 for lactation Debut, Milieu
        ' and Fin, then 4 and 5 for tarissement Debut and Fin. AjouterCalculITK saves the rations
        ' in this same order, so the two lists must stay aligned.
        Dim noRation As Integer = 1
        For Each cbx In New List(Of ComboBox)(New ComboBox() {cbRationLactationDebut, cbRationLactationMilieu, cbRationLactationFin, _
                                                              cbRationTarissementDebut, cbRationTarissementFin})
            Try

                ' Recuperation du calcul ITK
                Dim calculInitial As Calcul = (From calITK As CalculITK In Declarations.db.CalculITK
                                               Where calITK.Code_ITK = ViewModel.ITKEnCours.Code_itk And calITK.Code_user = CODE_TECHNICIEN_BASE And calITK.Code_region_user = CODE_REGION_BASE And calITK.No_ration = noRation
                                               Select calITK.CalculX).SingleOrDefault

                ' Remplie le combo en fonction du calITK
                If Not IsNothing(calculInitial) Then

                    ' Si le calcul est déjà dans le combo ajouter sa selection, sinon l'ajouter même si il a été archivé
                    Dim estDejaPresent As Boolean = False
                    ' With an ItemsSource of Nothing this loop throws, and the Catch below logs
                    ' it. A matching entry is selected and the loop carries on, so the last match
                    ' wins.
                    For Each item In cbx.ItemsSource
                        If item.Code_calcul = calculInitial.Code_calcul Then

                            estDejaPresent = True
                            cbx.SelectedItem = item

                            ' Ajout des rations archivées dans le combo
                            ' Si il n'est pas présent dans le combobox, empeche les doublons
                        End If
                    Next
                    If Not estDejaPresent Then

                        ' A separate Calcul receives the stored values, so the "*" prefix below
                        ' changes the Nom of this instance and not calculInitial.
                        Dim rationArchivee As New Calcul
                        rationArchivee.CopyFrom(calculInitial)

                        ' Selon la ration, différents critères pour le préfixe
                        Dim listeCodeProductionFamilleRation As List(Of Integer)
                        If VachesLaitieres Then
                            ' These lists repeat the codes that InitialiserListeRation gives each
                            ' combo, and must be kept in step with them.
                            Select Case noRation
                                Case 1
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {CODE_VL_DEBUT})
                                Case 2
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {CODE_VL_MILIEU, CODE_VL_ROBOT})
                                Case 3
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {CODE_VL_FIN})
                                Case 4
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {CODE_VL_TARISSEMENT})
                                Case 5
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {CODE_VL_TARISSEMENT})
                                Case Else
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {})
                            End Select
                        Else
                            ' For VA only rations 1 and 4 are used. Any other stored ration gets
                            ' an empty list, fails the Contains test and is prefixed.
                            Select Case noRation
                                Case 1
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {CODE_VA_LACTATION})
                                Case 4
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {CODE_VA_GESTATION})
                                Case Else
                                    listeCodeProductionFamilleRation = New List(Of Integer)(New Integer() {})
                            End Select
                        End If

                        ' Si il est archivé ou que le type ets incorrect, lui donne un préfixe
                        If Not rationArchivee.Archive Or Not listeCodeProductionFamilleRation.Contains(rationArchivee.Code_production) Then
                            rationArchivee.Nom = "*" & rationArchivee.Nom
                        End If

                        ' Re-remplissage du combo avec l'ancienne valeur
                        Dim listeCalcul = DirectCast(cbx.ItemsSource, List(Of Calcul))
                        If IsNothing(listeCalcul) Then
                            listeCalcul = New List(Of Calcul)
                        End If
                        listeCalcul.Add(rationArchivee)
                        cbx.ItemsSource = listeCalcul

                        ' Selectionne la ration
                        cbx.SelectedItem = rationArchivee

                    End If

                End If

            Catch ex As Exception

                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            End Try
            ' The increment sits outside the Try, so a failure on one combo does not shift the
            ' ration number used for the following ones.
            noRation += 1
        Next

    End Sub

    ''' <summary>
    ''' Chargement des commentaires
    ''' </summary>
    Private Sub ChargeCommentaires()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' Charge commentaires Lactation et tarissement
            txtLactCommentaire.Text = ViewModel.ChargeCommentaires(NO_BLOC_LACTATION)
            txtTariCommentaire.Text = ViewModel.ChargeCommentaires(NO_BLOC_TARISSEMENT)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Chargement des bilans
    ''' </summary>
    Private Sub ChargeTableaux()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            ' Charge tableaux lactation et tarissement
            dgLactation.ItemsSource = ViewModel.ChargeTableaux(CodeEtape1, NO_BLOC_LACTATION, 3)
            dgTariDebut.ItemsSource = ViewModel.ChargeTableaux(CodeEtape2, NO_BLOC_TARISSEMENT, 1)
            dgTariFin.ItemsSource = ViewModel.ChargeTableaux(CodeEtape2, 3, 1)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

#End Region

#Region "Calcul et remplissage Tableau Lacatation"

    ''' <summary>
    ''' Rempli le tableau en mode paramétrage
    ''' </summary>
    Private Sub RemplirTableauLactation()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            ' Récuperation des rations
            Dim calcDebut As Calcul = cbRationLactationDebut.SelectedItem
            Dim calcMilieu As Calcul = cbRationLactationMilieu.SelectedItem
            Dim calcFin As Calcul = cbRationLactationFin.SelectedItem

            'Remplissage du tableau
            dgLactation.ItemsSource = ViewModel.RemplirTableauLactation(calcDebut, calcMilieu, calcFin)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

#End Region

#Region "Calcul et remplissage Tableau Tarissement"

    ''' <summary>
    ''' Rempli le tableau de tarissement en debut de tarissement en mode paramétrage
    ''' </summary>
    Private Sub RemplirTableauTarieDebut()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            ' Récuperation des rations
            Dim calcTarieDeb As Calcul = cbRationTarissementDebut.SelectedItem

            ' Remplissage du tableau
            dgTariDebut.ItemsSource = ViewModel.RemplirTableauTarie(calcTarieDeb)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Rempli le tableau de tarissement en fin de tarissement en mode paramétrage
    ''' </summary>
    Private Sub RemplirTableauTarieFin()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            ' Récuperation des rations
            Dim calcTarieFin As Calcul = cbRationTarissementFin.SelectedItem

            ' Remplissage du tableau
            dgTariFin.ItemsSource = ViewModel.RemplirTableauTarie(calcTarieFin)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

#End Region

#Region "Fonctions de contrôle"

    ''' <summary>
    ''' Prépare le controle lors d'une mise à jour
    ''' On remet les contorles à NOTHING car on ne veut pas supprimer
    ''' </summary>
    Private Sub RemplirControleParametrageMAJ()

        ' Taken when returning from the results. Its Eolia lists and its lactation and
        ' tarissement rations are what BtnSuivantClick compares against.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        RemplirListeContorle(Of ProduitEolia)(lvEoliaLact.ItemsSource, controleParamLactEoliaMAJ)
        RemplirListeContorle(Of ProduitEolia)(lvEoliaTarie.ItemsSource, controleParamTarieEoliaMAJ)

        Dim listeRations As New List(Of Calcul)
        listeRations.Add(cbRationLactationDebut.SelectedItem)
        listeRations.Add(cbRationLactationMilieu.SelectedItem)
        listeRations.Add(cbRationLactationFin.SelectedItem)
        RemplirListeContorle(listeRations, controleRationsLactationMAJ)

        ' A snapshot of Nothing stands for no selected ration, and EstClassEgal compares
        ' SelectedItem against it.
        controleRationTarieDebMAJ = New Calcul
        If Not IsNothing(cbRationTarissementDebut.SelectedItem) Then
            controleRationTarieDebMAJ.CopyFrom(cbRationTarissementDebut.SelectedItem)
        Else
            controleRationTarieDebMAJ = Nothing
        End If

        controleRationTarieFinMAJ = New Calcul
        If Not IsNothing(cbRationTarissementFin.SelectedItem) Then
            controleRationTarieFinMAJ.CopyFrom(cbRationTarissementFin.SelectedItem)
        Else
            controleRationTarieFinMAJ = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Rempli les controles en mode paramétrage
    ''' </summary>
    Private Sub RemplirControleParametrage()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        RemplirListeContorle(Of ProduitEolia)(lvEoliaLact.ItemsSource, controleParamLactEolia)
        RemplirListeContorle(Of ProduitEolia)(lvEoliaTarie.ItemsSource, controleParamTarieEolia)

        Dim listeRations As New List(Of Calcul)
        listeRations.Add(cbRationLactationDebut.SelectedItem)
        listeRations.Add(cbRationLactationMilieu.SelectedItem)
        listeRations.Add(cbRationLactationFin.SelectedItem)
        RemplirListeContorle(listeRations, controleRationsLactation)

        ' Same rule as the update snapshot: Nothing means no tarissement ration was selected.
        controleRationTarieDeb = New Calcul
        If Not IsNothing(cbRationTarissementDebut.SelectedItem) Then
            controleRationTarieDeb.CopyFrom(cbRationTarissementDebut.SelectedItem)
        Else
            controleRationTarieDeb = Nothing
        End If

        controleRationTarieFin = New Calcul
        If Not IsNothing(cbRationTarissementFin.SelectedItem) Then
            controleRationTarieFin.CopyFrom(cbRationTarissementFin.SelectedItem)
        Else
            controleRationTarieFin = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Rempli les controles en mode resultats
    ''' </summary>
    Private Sub RemplirControleResultats()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        RemplirListeContorle(Of TableauRation)(dgLactation.ItemsSource, controleLactation)
        RemplirListeContorle(Of TableauRation)(dgTariDebut.ItemsSource, controleTarie1)
        RemplirListeContorle(Of TableauRation)(dgTariFin.ItemsSource, controleTarie2)

        RemplirListeContorle(Of ProduitEoliaITK)(optLactEfficaciteRes.DataContext, controleLactEolia)
        RemplirListeContorle(Of ProduitEoliaITK)(optTariEfficaciteRes.DataContext, controleTarieEolia)

        contoleLactCommentaire = txtLactCommentaire.Text
        contorleTarieCommentaire = txtTariCommentaire.Text

    End Sub

#End Region

#Region "Ajout dans la base"

#Region "Ajouts"

    ''' <summary>
    ''' Ajout les Commentaires
    ''' </summary>
    Private Sub AjouterCommentaires()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ViewModel.AjouterCommentaires(txtLactCommentaire.Text, NO_BLOC_LACTATION)
        ViewModel.AjouterCommentaires(txtTariCommentaire.Text, NO_BLOC_TARISSEMENT)

    End Sub

    ''' <summary>
    ''' Ajout les ProduitEolia
    ''' </summary>
    Private Sub AjouterProduitsEolia()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' EcranEnCours decides the source. The parametrage ListViews hold ProduitEolia and the
        ' results controls hold ProduitEoliaITK. Both lists are passed in step with CodeEtape1 and
        ' CodeEtape2.
        Try

            ' Ajout des ProduitEolia
            If EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
                '- En mode parametrage
                ViewModel.AjouterProduitsEoliaParametrage( _
                    New List(Of List(Of ProduitEolia))(New List(Of ProduitEolia)() {lvEoliaLact.ItemsSource, lvEoliaTarie.ItemsSource}), _
                    New List(Of Integer)(New Integer() {CodeEtape1, CodeEtape2}))
            Else
                '- En mode résultats
                ViewModel.AjouterProduitsEoliaResultats( _
                    New List(Of List(Of ProduitEoliaITK))(New List(Of ProduitEoliaITK)() {optLactEfficaciteRes.GetItems, optTariEfficaciteRes.GetItems}), _
                    New List(Of Integer)(New Integer() {CodeEtape1, CodeEtape2}))
            End If

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Ajout les CalculITK
    ''' </summary>
    Private Sub AjouterCalculITK()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim calculList As New List(Of Calcul)

        ' This list always has five entries, in No_ration order 1 to 5, with Nothing for an empty
        ' combo. ChargeRationsEnregistrees reads them back by that position.
        For Each cbx In New Object() {cbRationLactationDebut.SelectedItem, cbRationLactationMilieu.SelectedItem, cbRationLactationFin.SelectedItem, _
                                      cbRationTarissementDebut.SelectedItem, cbRationTarissementFin.SelectedItem}
            Dim calc As Calcul = cbx
            calculList.Add(calc)
        Next

        ' Ajout des Calculs
        '- En mode parametrage
        ViewModel.AjouterCalculITK(calculList, 1)

    End Sub

    ''' <summary>
    ''' Ajout les QuantiteProduitITK
    ''' </summary>
    Private Sub AjouterQuantiteProduitsITK()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            ' Ajout des ProduitsQuantiteITK
            '- En mode resultats
            ViewModel.AjouterQuantiteProduitsITK(TryCast(dgLactation.ItemsSource, List(Of TableauRation)), NO_BLOC_LACTATION, CodeEtape1, 3)
            ViewModel.AjouterQuantiteProduitsITK(TryCast(dgTariDebut.ItemsSource, List(Of TableauRation)), 2, CodeEtape2, 1)
            ViewModel.AjouterQuantiteProduitsITK(TryCast(dgTariFin.ItemsSource, List(Of TableauRation)), 3, CodeEtape2, 1)

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub

#End Region

#Region "Modifications"

    ''' <summary>
    ''' Modifie les Commentaires
    ''' </summary>
    Private Sub ModifierCommentaires()

        ' All stored comments of the ITK are deleted and then written again from the text boxes,
        ' so rows are replaced rather than updated.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Supressions des Commentaires
        ITKViewModel.SupprimerCommentaires(ViewModel.ITKEnCours)

        ' Ajout des Commentaires
        AjouterCommentaires()

    End Sub

    ''' <summary>
    ''' Modifie les ProduitEolia
    ''' </summary>
    Private Sub ModifierProduitsEolia()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Supressions des ProduitEolia
        ITKViewModel.SupprimerProduitsEolia(ViewModel.ITKEnCours)

        ' Ajout des ProduitEolia
        AjouterProduitsEolia()

    End Sub

    ''' <summary>
    ''' Modifie les CalculITK
    ''' </summary>
    Private Sub ModifierCalculITK()

        ' After the delete, AjouterCalculITK writes all five positions again, including empty
        ' ones.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Supression des CalculITK
        ITKViewModel.SupprimerCalculITK(ViewModel.ITKEnCours)

        ' Ajout des CalculITK
        AjouterCalculITK()

    End Sub

    ''' <summary>
    ''' Modifie les QuantiteProduitITK
    ''' </summary>
    Private Sub ModifierQuantiteProduitsITK()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Supressions des QuantiteProduitITK
        ITKViewModel.SupprimerQuantiteProduitsITK(ViewModel.ITKEnCours)

        ' Ajout des ProduitsQuantiteITK
        AjouterQuantiteProduitsITK()

    End Sub

#End Region

    ''' <summary>
    ''' Vérifie si au moins une valeur à été modifiée
    ''' </summary>
    ''' <returns></returns>
    Private Function ModificationApportee() As Boolean

        ' Récupère les produits parametrage
        Dim listeRations As New List(Of Calcul)
        listeRations.Add(cbRationLactationDebut.SelectedItem)
        listeRations.Add(cbRationLactationMilieu.SelectedItem)
        listeRations.Add(cbRationLactationFin.SelectedItem)

        'Modification dans le parametrage
        If Not EstControleEgal(listeRations, controleRationsLactation) Then
            Return True
        ElseIf Not EstClassEgal(cbRationTarissementDebut.SelectedItem, controleRationTarieDeb) Then
            Return True
        ElseIf Not EstClassEgal(cbRationTarissementFin.SelectedItem, controleRationTarieFin) Then
            Return True
        ElseIf Not EstControleEgal(Of ProduitEolia)(lvEoliaLact.ItemsSource, controleParamLactEolia) Then
            Return True
        ElseIf Not EstControleEgal(Of ProduitEolia)(lvEoliaTarie.ItemsSource, controleParamTarieEolia) Then
            Return True
            'Modification dans les resultats
        ElseIf Not EstControleEgal(Of TableauRation)(dgLactation.ItemsSource, controleLactation) Then
            Return True
        ElseIf Not EstControleEgal(Of TableauRation)(dgTariDebut.ItemsSource, controleTarie1) Then
            Return True
        ElseIf Not EstControleEgal(Of TableauRation)(dgTariFin.ItemsSource, controleTarie2) Then
            Return True
        ElseIf Not EstControleEgal(Of ProduitEoliaITK)(optLactEfficaciteRes.DataContext, controleLactEolia) Then
            Return True
        ElseIf Not EstControleEgal(Of ProduitEoliaITK)(optTariEfficaciteRes.DataContext, controleTarieEolia) Then
            Return True
        ElseIf Not contoleLactCommentaire.Equals(txtLactCommentaire.Text) Then
            Return True
        ElseIf Not contorleTarieCommentaire.Equals(txtTariCommentaire.Text) Then
            Return True
        Else
            Return False
        End If

    End Function

#Region "Enregistrements"

    ''' <summary>
    ''' Enregistre les données du parametrage si création ou modification
    ''' </summary>
    Private Sub EnregistrerParametrage()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Creation and Clone both insert a new ITK. Only Modification deletes and rewrites the
        ' stored rows.
        If ITKState <> State.Modification Then
            ' Si creation ajoute le calculITK
            ViewModel.AjouterITK()
            ' Saving from the parametrage writes no comments and no quantities.
            AjouterCalculITK()
            AjouterProduitsEolia()
        Else
            ' Si Modification supprimer/ajouter les calculITK
            ViewModel.ModifierITK()
            ModifierCalculITK()
            ModifierProduitsEolia()
        End If

        ' L'ITK est dorénavant creer
        ITKState = State.Modification

        ' The state becomes Modification so a second save updates the same ITK. The parametrage
        ' snapshot is refreshed so the saved rations no longer count as a change.
        RemplirControleParametrage()

    End Sub

    ''' <summary>
    ''' Enregistre les données des résultats si création ou modification
    ''' </summary>
    Private Sub EnregistrerResultats()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ITKState <> State.Modification Then
            ' Si creation ajoute l'ITK
            ViewModel.AjouterITK()
            AjouterCommentaires()
            AjouterCalculITK()
            AjouterProduitsEolia()
            AjouterQuantiteProduitsITK()
        Else
            ' Si Modification supprimer le calcul itk   
            ViewModel.ModifierITK()
            ModifierCommentaires()
            ModifierCalculITK()
            ModifierProduitsEolia()
            ModifierQuantiteProduitsITK()
        End If

        ' L'ITK est dorénavant créée
        ITKState = State.Modification

        ' Both snapshots are refreshed, since this save writes the parametrage and the results
        ' together.
        RemplirControleParametrage()
        RemplirControleResultats()

    End Sub

#End Region

#End Region

#Region "Template et Affichage"

    ''' <summary>
    ''' Charge le nom Eleveur dans les resultats
    ''' </summary>
    Private Sub ChargeNomEleveur()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' EleveurX must be set on the ITK. The name replaces the whole text of lblNom.
        lblNom.Text = ViewModel.ITKEnCours.EleveurX.Nom
    End Sub

#Region "Bandeau de bontons"

#Region "Navigation"

    ''' <summary>
    ''' Action sur le click pour aller à la page des résultats
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnSuivantClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Charge les listes Eolia
        If Not IsNothing(controleParamLactEoliaMAJ) Then
            ' Si la liste des produits à changée ou si un produit à été supprimé (car non géré par le controle)
            If Not EstControleEgal(Of ProduitEolia)(lvEoliaLact.ItemsSource, controleParamLactEoliaMAJ) Or (lvEoliaLact.Items.Count <> optLactEfficaciteRes.GetItems.Count) Then
                ' Init runs only when the parametrage list differs from the snapshot taken by
                ' BtnPrecedentClick or its length differs from the results list. An unchanged list
                ' leaves optLactEfficaciteRes as it was.
                optLactEfficaciteRes.Init(lvEoliaLact.ItemsSource, CodeEtape1, NO_BLOC_LACTATION, ViewModel.ITKEnCours)
            End If
        Else
            ' With no snapshot yet there is nothing to compare against, so the results list is
            ' always built.
            optLactEfficaciteRes.Init(lvEoliaLact.ItemsSource, CodeEtape1, NO_BLOC_LACTATION, ViewModel.ITKEnCours)
        End If

        If Not IsNothing(controleParamTarieEoliaMAJ) Then
            ' Si la liste des produits à changée ou si un produit à été supprimé (car non géré par le controle)
            If Not EstControleEgal(Of ProduitEolia)(lvEoliaTarie.ItemsSource, controleParamTarieEoliaMAJ) Or (lvEoliaTarie.Items.Count <> optTariEfficaciteRes.GetItems.Count) Then
                optTariEfficaciteRes.Init(lvEoliaTarie.ItemsSource, CodeEtape2, NO_BLOC_TARISSEMENT, ViewModel.ITKEnCours)
            End If
        Else
            optTariEfficaciteRes.Init(lvEoliaTarie.ItemsSource, CodeEtape2, NO_BLOC_TARISSEMENT, ViewModel.ITKEnCours)
        End If

        ' Si les rations ou le nombre de repas ont été modifié, on update le tableau
        If Not IsNothing(controleRationsLactationMAJ) AndAlso Not IsNothing(dgLactation.ItemsSource) Then
            Dim listeRations As New List(Of Calcul)
            listeRations.Add(cbRationLactationDebut.SelectedItem)
            listeRations.Add(cbRationLactationMilieu.SelectedItem)
            listeRations.Add(cbRationLactationFin.SelectedItem)
            ' controleRationsLactationMAJ is filled only by BtnPrecedentClick, so the first pass
            ' to the results always rebuilds the table. After a return to the parametrage, the
            ' table is rebuilt only when one of the three rations changed, which keeps quantities
            ' edited in dgLactation.
            If Not EstControleEgal(listeRations, controleRationsLactationMAJ) Then
                RemplirTableauLactation()
            End If
        Else
            RemplirTableauLactation()
        End If

        ' Like the lactation table, the tarissement tables compare against the snapshot taken by
        ' BtnPrecedentClick, so a table is kept, with its edited quantities, while its ration is
        ' unchanged. With no snapshot or no table yet, it is always rebuilt.
        If Not IsNothing(controleRationTarieDebMAJ) AndAlso Not IsNothing(dgTariDebut.ItemsSource) Then
            ' Si la ration a changé
            If Not EstClassEgal(cbRationTarissementDebut.SelectedItem, controleRationTarieDebMAJ) Then
                ' Calcul et completion du tableau
                RemplirTableauTarieDebut()
            End If
        Else
            RemplirTableauTarieDebut()
        End If

        If Not IsNothing(controleRationTarieFinMAJ) AndAlso Not IsNothing(dgTariFin.ItemsSource) Then
            If Not EstClassEgal(cbRationTarissementFin.SelectedItem, controleRationTarieFinMAJ) Then
                ' Calcul et remplissage du tableau
                RemplirTableauTarieFin()
            End If
        Else
            RemplirTableauTarieFin()
        End If

        ' Charge Nom Eleveur
        ChargeNomEleveur()

        RemplirControleResultats()

        AfficherEcran(EtatEcran.ECRAN_RESULTATS)

    End Sub

    ''' <summary>
    ''' Action sur le click pour aller à la page de parametrage
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnPrecedentClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnPrecedentClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        RemplirControleParametrageMAJ()
        AfficherEcran(EtatEcran.ECRAN_PARAMETRAGE)
    End Sub

#End Region

#Region "Combobox"
    ''' <summary>
    ''' Copie Milieu dans Debut
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnMilToDebClick(sender As Object, e As RoutedEventArgs) Handles btnMilToDeb.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(cbRationLactationMilieu, cbRationLactationDebut)
    End Sub
    ''' <summary>
    ''' Copie Debut dans Milieu
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnDebToMilClick(sender As Object, e As RoutedEventArgs) Handles btnDebToMil.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(cbRationLactationDebut, cbRationLactationMilieu)
    End Sub
    ''' <summary>
    ''' Copie Fin dans Milieu
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFinToMilClick(sender As Object, e As RoutedEventArgs) Handles btnFinToMil.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(cbRationLactationFin, cbRationLactationMilieu)
    End Sub
    ''' <summary>
    ''' Copie Milieu dans Fin
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnMilToFinClick(sender As Object, e As RoutedEventArgs) Handles btnMilToFin.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(cbRationLactationMilieu, cbRationLactationFin)
    End Sub
    ''' <summary>
    ''' Copie Fin dans Debut
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFinToDebClick(sender As Object, e As RoutedEventArgs) Handles btnFinToDeb.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(cbRationTarissementFin, cbRationTarissementDebut)
    End Sub
    ''' <summary>
    ''' Copie Debut dans Fin
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnDebToFinClick(sender As Object, e As RoutedEventArgs) Handles btnDebToFin.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CopierRation(cbRationTarissementDebut, cbRationTarissementFin)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Désactivation de la page
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub LayoutRootResultatsIsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles LayoutRootResultats.IsEnabledChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' While a layout is disabled, the half-transparent overlay covers the page above it.
        If LayoutRootResultats.IsEnabled Then

            UnenabledBorder.Visibility = Visibility.Hidden

        Else

            UnenabledBorder.Visibility = Visibility.Visible

        End If

    End Sub

    ''' <summary>
    ''' Désactivation de la page de parametrage
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub LayoutRootParametrageIsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles LayoutRootParametrage.IsEnabledChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If LayoutRootParametrage.IsEnabled Then

            UnenabledBorder.Visibility = Visibility.Hidden

        Else

            UnenabledBorder.Visibility = Visibility.Visible

        End If

    End Sub

#Region "Gestions des uc"

#Region "Bandeau pour sauvegarder"

    ''' <summary>
    ''' Sauvegarder, fait apparaitre la page d'enregistrement
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnSauvegarderClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Init page 
        ucSasieNom.Init(ViewModel.ITKEnCours, ITKState)

        ' Fait  apparaitre la page
        ucSasieNom.Visibility = Windows.Visibility.Visible
        UnenabledBorder.Visibility = Visibility.Visible

    End Sub

#End Region

    ''' <summary>
    ''' Abandonner
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Function BtnAbandonneClick(sender As Object, e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Si on passe par ici le RoadBook est déjà ouvert
        If Not AbandonnerRoadBook Then

            If ModificationApportee() Then

                ' No falls through and closes without saving. Yes opens the name panel; Yes and
                ' Cancel return False, which VLClosing turns into e.Cancel.
                Dim reponse As Integer = MsgBox(Traduire("Voulez-vous enregistrer les changements effectués ? ", False, False, ""), vbQuestion + vbYesNoCancel, Nothing)

                If reponse = vbYes Then
                    BtnSauvegarderClick(sender, New RoutedEventArgs)
                    Return False
                ElseIf reponse = vbCancel Then
                    Return False
                End If

            End If
            'Recharger la liste
            ParentPage.ChargerListeITK()

            'Si l'appel se fait depuis le bouton de fermeture : Fermer la fiche résultat avant de fermer le roadbook
            If sender.Equals(ucBandeauButtons.btnFermer) Then
                ' Set before Close so that VLClosing, which this Close raises, skips the prompt
                ' instead of asking a second time.
                AbandonnerRoadBook = True
                ' Me.Parent must be a Window, as VacheLaitiereLoaded also assumes.
                Dim fenetreResultat As Window = Me.Parent
                fenetreResultat.Close()
                Return True
            Else
                Return True
            End If
        Else
            Return True
        End If

    End Function

#Region "Gestion des lsites de produits"

    ''' <summary>
    ''' Créer un nouveau Produit parametrage
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnCreerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Affiche la liste des produits Parametrage
        ucListeProduits.Visibility = Windows.Visibility.Visible
        ' Disabling the layout shows the overlay through LayoutRootParametrageIsEnabledChanged.
        ' UCListeProduitsFermer or UCListeProduitsValider re-enable it.
        LayoutRootParametrage.IsEnabled = False
        ' Charge la liste des produits Parametrage
        ucListeProduits.LoadListITK(ViewModel.ITKEnCours)

    End Sub

    ''' <summary>
    ''' Charge la liste des produits de lactation lors d'un double click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgLactationMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgLactation.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Affiche la liste des produits Parametrage lactation
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False

        ' Charge la liste des produits Parametrage
        ucListeProduits.LoadListProduits(1, ViewModel.ITKEnCours, dgLactation.ItemsSource)

    End Sub

    ''' <summary>
    ''' Charge la liste des produits de tarissement lors d'un double click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgTariDebutMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgTariDebut.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Affiche la liste des produits Parametrage tarissement
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False

        ' Charge la liste des produits Parametrage de tarissement
        ucListeProduits.LoadListProduits(2, ViewModel.ITKEnCours, dgTariDebut.ItemsSource)

    End Sub

    ''' <summary>
    ''' Charge la liste des produits de tarissement lors d'un double click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgTariFinMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgTariFin.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Affiche la liste des produits Parametrage tarissement
        ucListeProduits.Visibility = Windows.Visibility.Visible
        LayoutRootResultats.IsEnabled = False

        ' Charge la liste des produits Parametrage de tarissement
        ucListeProduits.LoadListProduits(3, ViewModel.ITKEnCours, dgTariFin.ItemsSource)

    End Sub

    ''' <summary>
    ''' Affichage de la listeAjouter lors d'un clic sur le lvEolia de Lactation
    ''' </summary>
    Private Sub LvEoliaLactMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvEoliaLact.MouseUp

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Initialise la listeAjouter
        ucChoixProduitEolia.Init(lvEoliaLact.ItemsSource, CodeEtape1)

        ' Read by UCChoixProduitEoliaValider: 1 sends the result to lvEoliaLact, any other value
        ' sends it to lvEoliaTarie.
        ucChoixProduitEolia.noBloc = 1

        ' Affiche la listeAjouter
        UnenabledBorder.Visibility = Visibility.Visible
        ' The Eolia popup leaves the layouts enabled, so the overlay is shown directly here and
        ' hidden again by UCChoixProduitEoliaFermer or UCChoixProduitEoliaValider.
        ucChoixProduitEolia.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Affichage de la listeAjouter lors d'un clic sur le lvEolia de Tarissement
    ''' </summary>
    Private Sub LvEoliaTarieMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvEoliaTarie.MouseUp

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Initialise la listeAjouter
        ucChoixProduitEolia.Init(lvEoliaTarie.ItemsSource, CodeEtape2)

        ucChoixProduitEolia.noBloc = 2

        ' Affiche la listeAjouter
        UnenabledBorder.Visibility = Visibility.Visible
        ucChoixProduitEolia.Visibility = Windows.Visibility.Visible

    End Sub

#End Region

#Region "Retourner depuis les remplacements par des defaultpopup"

    ''' <summary>
    ''' Fermeture de la listeAjouter
    ''' </summary>
    Private Sub UCChoixProduitEoliaFermer(sender As Object, e As EventArgs) Handles ucChoixProduitEolia.Fermer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Réaffiche la page
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Ajout de la nouvelle liste dans le lvEolia
    ''' </summary>
    Private Sub UCChoixProduitEoliaValider(sender As Object, e As EventArgs) Handles ucChoixProduitEolia.Valider

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Réaffiche la page
        ucChoixProduitEolia.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Visibility.Collapsed

        If ucChoixProduitEolia.noBloc = 1 Then
            ' Converts the selected items into produit and inserts it into the listBoxITK
            lvEoliaLact.ItemsSource = Nothing
            lvEoliaLact.ItemsSource = ucChoixProduitEolia.listeResultats
        Else
            ' Converts the selected items into produit and inserts it into the listBoxITK
            lvEoliaTarie.ItemsSource = Nothing
            lvEoliaTarie.ItemsSource = ucChoixProduitEolia.listeResultats
        End If

    End Sub

#End Region

#End Region

#Region "Changement d'affichage"

    ''' <summary>
    ''' Afficher l'écran
    ''' </summary>
    ''' <param name="newEcran"></param>
    ''' <remarks></remarks>
    Private Sub AfficherEcran(newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' EcranEnCours also decides which save path UCSasieNomValider takes and which Eolia lists
        ' AjouterProduitsEolia writes.
        EcranEnCours = newEcran
        Select Case EcranEnCours
            Case EtatEcran.ECRAN_PARAMETRAGE
                LayoutRootParametrage.Visibility = Windows.Visibility.Visible
                LayoutRootResultats.Visibility = Windows.Visibility.Collapsed
            Case EtatEcran.ECRAN_RESULTATS
                LayoutRootParametrage.Visibility = Windows.Visibility.Collapsed
                LayoutRootResultats.Visibility = Windows.Visibility.Visible
        End Select

        ' Mise à jour du bandeau de bouton
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Mettre à jour l'affichage des boutons d'actions
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, -1, Location.MONDIAL)
    End Sub

#End Region

#Region "Fermeture des uc"

    ''' <summary>
    ''' Cache le Sasie Nom, fermeture
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UCSasieNomFermer(sender As Object, e As EventArgs) Handles ucSasieNom.Fermer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Réaffiche la page
        ucSasieNom.Visibility = Windows.Visibility.Collapsed
        UnenabledBorder.Visibility = Visibility.Collapsed


    End Sub

    ''' <summary>
    ''' Cache le Sasie Nom, validation
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UCSasieNomValider(sender As Object, e As EventArgs) Handles ucSasieNom.Valider

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Réaffiche la page
        UnenabledBorder.Visibility = Visibility.Collapsed
        ucSasieNom.Visibility = Windows.Visibility.Collapsed

        ' The screen shown decides what is saved. The parametrage writes rations and Eolia
        ' products only; the results also write comments and quantities.
        If EcranEnCours = EtatEcran.ECRAN_PARAMETRAGE Then
            EnregistrerParametrage()
        Else
            EnregistrerResultats()
        End If

    End Sub

    ''' <summary>
    ''' Cache la liste des produits
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UCListeProduitsFermer(sender As Object, e As EventArgs) Handles ucListeProduits.Fermer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Réaffiche la page
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        ' Both layouts are re-enabled because the list may have been opened from either screen.
        LayoutRootParametrage.IsEnabled = True
        LayoutRootResultats.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Cache la liste des produits/Nouveau Produit
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UCListeProduitsValider(sender As Object, e As EventArgs) Handles ucListeProduits.Valider

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Réaffiche la page
        ucListeProduits.Visibility = Windows.Visibility.Collapsed
        LayoutRootParametrage.IsEnabled = True

        Select Case EcranEnCours

            ' In the parametrage, the product list returns an ITK and the page is re-initialised
            ' as a clone of it. This reloads the rations, lists and snapshots.
            Case EtatEcran.ECRAN_PARAMETRAGE

                ' Clone the resultatITK and than allow only resultats
                Init(ucListeProduits.resultatITK, State.Clone, ParentPage)

            Case Else

                ' NoTableau is the number the double-click handlers pass to LoadListProduits: 1
                ' for dgLactation, 2 for dgTariDebut, 3 for dgTariFin.
                Select Case ucListeProduits.NoTableau

                    Case 1

                        ' Initialise un nouveau TableauRation
                        Dim newTR As New TableauRation With {.Code_produit = ucListeProduits.resultatProduit.Code_produit, .Produit = ucListeProduits.resultatProduit, .Quantite1 = Nothing, .Quantite2 = Nothing, .Quantite3 = Nothing}

                        Dim listeTR As New List(Of TableauRation)

                        ' A missing or empty source is replaced by a new one-row list.
                        If Not IsNothing(dgLactation.ItemsSource) AndAlso dgLactation.Items.Count > 0 Then
                            listeTR = dgLactation.ItemsSource
                            ' ToList builds a new List, and assigning a new instance is what makes
                            ' the DataGrid show the added row. The grid source must be a List(Of
                            ' TableauRation).
                            dgLactation.ItemsSource = AddNewItem(Of TableauRation)(listeTR, newTR).ToList
                        Else
                            listeTR.Add(newTR)
                            dgLactation.ItemsSource = listeTR
                        End If

                    Case 2

                        ' Initialise un nouveau TableauRation
                        Dim newTR As New TableauRation With {.Code_produit = ucListeProduits.resultatProduit.Code_produit, .Produit = ucListeProduits.resultatProduit, .Quantite1 = Nothing}

                        Dim listeTR As New List(Of TableauRation)

                        If Not IsNothing(dgTariDebut.ItemsSource) AndAlso dgTariDebut.Items.Count > 0 Then
                            listeTR = dgTariDebut.ItemsSource
                            dgTariDebut.ItemsSource = AddNewItem(Of TableauRation)(listeTR, newTR).ToList
                        Else
                            listeTR.Add(newTR)
                            dgTariDebut.ItemsSource = listeTR
                        End If

                    Case 3

                        ' Initialise un nouveau TableauRation
                        Dim newTR As New TableauRation With {.Code_produit = ucListeProduits.resultatProduit.Code_produit, .Produit = ucListeProduits.resultatProduit, .Quantite1 = Nothing}

                        Dim listeTR As New List(Of TableauRation)

                        If Not IsNothing(dgTariFin.ItemsSource) AndAlso dgTariFin.Items.Count > 0 Then
                            listeTR = dgTariFin.ItemsSource
                            dgTariFin.ItemsSource = AddNewItem(Of TableauRation)(listeTR, newTR).ToList
                        Else
                            listeTR.Add(newTR)
                            dgTariFin.ItemsSource = listeTR
                        End If

                End Select

        End Select

        LayoutRootResultats.IsEnabled = True

    End Sub

#End Region

#Region "Autre"

    ''' <summary>
    ''' Desélection du combobox si suppr
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CbxRationKeyUp(sender As Object, e As KeyEventArgs) Handles cbRationLactationFin.KeyUp, cbRationLactationMilieu.KeyUp, cbRationLactationDebut.KeyUp, cbRationTarissementDebut.KeyUp, cbRationTarissementFin.KeyUp

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Permet de déselectionner le combobox si suppr
        If e.Key = Key.Delete Then
            ' A cleared combo stays empty, and AjouterCalculITK then stores Nothing at its
            ' position.
            DirectCast(sender, ComboBox).SelectedItem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Désactivation de la page
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub AfficherCommentaires(sender As Object, e As EventArgs) Handles optTariEfficaciteRes.AfficherCommentaires, optLactEfficaciteRes.AfficherCommentaires

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The whole page stays disabled while the efficiency comments are shown, until
        ' CacherCommentaires re-enables it.
        Me.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Réactivation de la page
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CacherCommentaires(sender As Object, e As EventArgs) Handles optTariEfficaciteRes.CacherCommentaires, optLactEfficaciteRes.CacherCommentaires

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Me.IsEnabled = True
    End Sub

#End Region

#Region "Charger Affichage Societe"

    ''' <summary>
    ''' Affichage variable selon ICO
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerAffichageSociete()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Code_presentation 1 and 2 use built-in images. Any other value looks for LOGO_SOCIETE in
        ' REP_INI, BMP first and then JPG, and hides the logo if neither file exists.
        Select Case GestionInterfaces.ApplicationJalveLio.Code_presentation

            Case 1

                imgCynobex.Source = LoadImageFromFile("/Images/CYNOBEX-nouveau.jpg")
                imgIdeal.Source = LoadImageFromFile("/Images/Logos/IDEAL 02.jpg")
                imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                imgSaphirTarie.Source = LoadImageFromFile("/Images/Logos/SAPHIR LOGO RVB.jpg")
                imgCarreSyvatro.Visibility = Windows.Visibility.Collapsed

            Case 2

                imgCynobex.Source = LoadImageFromFile("/Images/SYVATRO.png")
                imgIdeal.Source = LoadImageFromFile("/Images/Logos/PIC_melbevan_system.jpg")
                imgSaphirLact.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                imgSaphirTarie.Source = LoadImageFromFile("/Images/Logos/EDEN-Logo jaune.png")
                imgCarreSyvatro.Visibility = Windows.Visibility.Visible

            Case Else

                ' Dir returns an empty string when no file matches.
                If Dir(REP_INI & "\" & LOGO_SOCIETE & ".BMP") <> "" Then

                    imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".BMP")

                ElseIf Dir(REP_INI & "\" & LOGO_SOCIETE & ".jpg") <> "" Then

                    imgCynobex.Source = LoadImageFromFile(REP_INI & "\" & LOGO_SOCIETE & ".JPG")

                Else
                    imgCynobex.Visibility = Windows.Visibility.Collapsed

                    imgCarreSyvatro.Visibility = Windows.Visibility.Visible

                End If

        End Select

    End Sub

#End Region

#Region "Fermeture de la fenêtre"

    Private Sub VLClosing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles win.Closing

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If Not AbandonnerRoadBook Then
            ' Passing Me as sender makes BtnAbandonneClick skip its own Close, because the window
            ' is already closing. Only a False result keeps the window open.
            If Not BtnAbandonneClick(Me, New RoutedEventArgs) Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub VacheLaitiereLoaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Until the page is loaded, win is Nothing and no Closing is handled. The page must be the
        ' direct content of a Window, since Parent is converted to Window here.
        win = Me.Parent
    End Sub

#End Region

#Region "Theme"

    ''' <summary>
    ''' Changement du theme de page
    ''' </summary>
    Private Sub ChangerTheme()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Changement couleur des rectangle
        If ViewModel.ITKEnCours.Code_type_itk = CODE_TYPE_ITK_VL Then
            'Changement de la couleur de la page
            DirectCast(FindResource("MainColor"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("MainColorVacheItineraires"), SolidColorBrush).Color
            ' FindResource returns the brush instances themselves, so changing Color recolours
            ' every element that uses these keys.
            DirectCast(FindResource("BackgroundClair"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("BackgroundVacheItinerairesClair"), SolidColorBrush).Color
            DirectCast(FindResource("BackgroundFonce"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("BackgroundVacheItinerairesFonce"), SolidColorBrush).Color
            DirectCast(FindResource("Foreground"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("ForegroundVacheItineraires"), SolidColorBrush).Color

            imgBandeau.Source = LoadImageFromFile("/Images/Logos/VL.png")
        Else
            'Changement de la couleur de la page
            DirectCast(FindResource("MainColor"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("MainColorBovinItineraires"), SolidColorBrush).Color
            DirectCast(FindResource("BackgroundClair"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("BackgroundBovinItinerairesClair"), SolidColorBrush).Color
            DirectCast(FindResource("BackgroundFonce"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("BackgroundBovinItinerairesFonce"), SolidColorBrush).Color
            DirectCast(FindResource("Foreground"), SolidColorBrush).Color = DirectCast(System.Windows.Application.Current.FindResource("ForegroundBovinItineraires"), SolidColorBrush).Color

            imgBandeau.Source = LoadImageFromFile("/Images/Logos/VA.jpg")
            ' For VA, the copy buttons, the Fin labels and dgTariFin are hidden, since only one
            ' ration per stage is chosen.
            stkCacheLact.Visibility = Windows.Visibility.Collapsed
            stkCacheRationTarie.Visibility = Windows.Visibility.Collapsed
            lblLactFin.Visibility = Windows.Visibility.Collapsed
            lblLactMilieu.Visibility = Windows.Visibility.Collapsed

            lblTarieFin.Visibility = Windows.Visibility.Collapsed
            dgTariFin.Visibility = Windows.Visibility.Collapsed
            
            dgTariDebut.Width = dgLactation.Width

            ' Columns are addressed by index, as declared in the XAML: 1 Debut, 2 Milieu, 3 Fin.
            ' Reordering the columns changes what is hidden and renamed.
            dgLactation.Columns.ElementAt(2).Visibility = Windows.Visibility.Collapsed
            dgLactation.Columns.ElementAt(3).Visibility = Windows.Visibility.Collapsed

            dgLactation.Columns.Item(1).Header = "Allaitement"
            dgTariDebut.Columns.Item(1).Header = "Gestation"

        End If

    End Sub

#End Region

#Region "Gestion impression"

    Private Sub BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Change la liste de produit Eolia
        ViewModel.ITKEnCours.ListeProduitsEolia = New List(Of List(Of ProduitEoliaITK))
        ' The lists are rebuilt from the screen, so printing shows the current values even when
        ' they are not saved.
        ViewModel.ITKEnCours.ListeProduitsEolia.Add(optLactEfficaciteRes.GetItems)
        ViewModel.ITKEnCours.ListeProduitsEolia.Add(optTariEfficaciteRes.GetItems)

        'Change la liste de commentaires
        ViewModel.ITKEnCours.ListeCommentaires = New List(Of String)
        ViewModel.ITKEnCours.ListeCommentaires.Add(txtLactCommentaire.Text)
        ViewModel.ITKEnCours.ListeCommentaires.Add(txtTariCommentaire.Text)

        'Change la liste de tableaux
        ViewModel.ITKEnCours.ListeTableaux = New List(Of DataGrid)
        ' The table order, lactation then tarissement Debut and Fin, follows the Eolia and comment
        ' lists above. VA has no tarissement Fin table.
        If VachesLaitieres Then
            ViewModel.ITKEnCours.ListeTableaux.Add(dgLactation)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgTariDebut)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgTariFin)
        Else
            ViewModel.ITKEnCours.ListeTableaux.Add(dgLactation)
            ViewModel.ITKEnCours.ListeTableaux.Add(dgTariDebut)
        End If

        Dim impression As New ImpressionITK
        impression.SetITK(ViewModel.ITKEnCours)
        impression.Imprimer("", True)

    End Sub

#End Region

#End Region

End Class

End Namespace
