Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Navigation

''' <summary>
''' Page de paramétrage des ateliers
''' </summary>
Public Class PageParametrage

    ' Etat actuel des différents écrans propres à la page
    Private EcranEnCours As EtatEcran

    ''' <summary>
    ''' WithEvents lets the Handles navigation.Navigating clause attach. It is set in Loaded because
    ''' NavigationService is Nothing until the page is hosted.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    Public Function OnBrowseBack() As ExecutedRoutedEventHandler
        Return Nothing
    End Function

    ' ViewModel pour la gestion de la liste
    Dim ViewModel As IViewModel

    ' Vue contenant les informations de la fiche produit
    Dim View As IParametrageView

    ' Page contenant la fiche produit
    Dim PageFiche As IPageFiche

    'Constructor est interdit, uniquement pour visualiser sous VS
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' constructor de la page de paramétrage
    ''' </summary>
    ''' <param name="view">Vue pour la page</param>
    ''' <param name="page">Page pour les informations de l'élément </param>
    Public Sub New(ByVal view As IParametrageView,ByVal page As IPageFiche)
        InitializeComponent()

        ' Traduction du form
        GestionApplication.TraduireForm(Me)

        ' Vue contenant les informations
        Me.View = view

        ' Chargement de la vue en source de données
        Me.DataContext = view

        ' Page contenant les informations de l'élément
        Me.PageFiche = page

        ' Pour l'affichage de la fiche dans le frame
        fraCadreCentral.Navigate(Me.PageFiche)

        ' Partie haute de l'écran, on initialise la barre de boutons pour la gestion des données
        ucBandeauButtons.InitParametrage()
       
        ' Affichage de l'écran de consultation dans une liste
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)

        ' Pour la mise à jour de la liste de boutons
        MiseAJourAffichageBoutonAction()

        ' et on affiche la liste de tous les élements 
        ChargerListeElement()
    End Sub

    ''' <summary>
    ''' Pour charger la liste d'éléments
    ''' </summary>
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' A loading failure is only logged, and the list keeps whatever it held before.
        Try
            View.GetListeElements()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Changement de sélection dans la liste
    ''' </summary>
    Private Sub LvElementsSelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lvElements.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Buttons that need a selection are enabled or disabled again for the new selection.
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Clic sur le bouton enregistrer d'un élément
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        PageFiche.BtnEnregistrerClick()
    End Sub

    ''' <summary>
    ''' Clic sur le bouton consulter la fiche produit
    ''' </summary>
    Private Sub BtnAfficherFicheClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Affichage de l'écran de consultation
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)

        ' Et on affiche l'élément sélectionné sur la fiche
        PageFiche.AfficherElement(lvElements.SelectedItem)
    End Sub

    ''' <summary>
    ''' clic sur le bouton fermer d'un élément
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Both paths return True, so the Navigating handler never cancels. In list mode, closing
        ' leaves for the empty page; from any other screen, it goes back to the list.
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Return True
            Case Else
        End Select

        PageFiche.BtnFermerClick()
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        Return True

    End Function

    ''' <summary>
    ''' Clic sur le bouton supprimer d'un élément
    ''' </summary>
    Private Sub BtnSupprimerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim msg As String
        Dim msgChoice As Integer

        ' On bati le message pour le choix de suppression
        If lvElements.SelectedItems.Count = 1 Then
            msg = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & lvElements.SelectedItem.Nom
        Else
            msg = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf
            ' Appends each name and a line break, for example "A" and "B" give msg & "A" & vbCrLf
            ' & "B" & vbCrLf.
            msg = lvElements.SelectedItems.Cast(Of Object)().Aggregate(msg, Function(current, item) current & item.Nom & vbCrLf)
        End If

        msgChoice = FunctionsApplication.MsgBox(msg, MsgBoxStyle.YesNo, Nothing)
        ' Any answer other than Yes, including closing the box, leaves the elements untouched.
        If msgChoice <> MsgBoxResult.Yes Then Return


        ' Deletion happens before the reload so the refreshed list no longer holds the removed
        ' elements.
        View.SupprimerElements(lvElements.SelectedItems)

        ' In edit mode the sheet still shows a deleted element, so the screen returns to the list.
        If EcranEnCours = EtatEcran.MODIFICATION Then
            AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        End If

        ' Mise à jour de la liste
        ChargerListeElement()

        ' Pour rafraîchir les informations liées dans la page
        Me.DataContext = Nothing
        Me.DataContext = View
    End Sub

    ''' <summary>
    ''' 20140305 
    ''' Clic sur le bouton modifier d'un élément
    ''' </summary>
    Private Sub BtnModifierClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Affichage de l'écran de modification
        AfficherEcran(EtatEcran.MODIFICATION)

        ' Et on affiche l'élément sélectionné sur la fiche
        PageFiche.ModifierElement(lvElements.SelectedItem)
    End Sub

    ''' <summary>
    ''' clic sur le bouton ajouter d'un élément
    ''' </summary>
    Private Sub BtnAjouterClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' The screen state is set before the sheet is initialised, as in the display and edit
        ' handlers, so the title and buttons match the new screen.
        AfficherEcran(EtatEcran.AJOUT)
        PageFiche.AjouterElement()
    End Sub

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' SelectedIndex is -1 when nothing is selected, which lets the button bar depend on the
        ' selection.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvElements.SelectedIndex, Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' Pour afficher l'écran souhaité
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' The state is stored before the title, the visibilities and the buttons are set, because
        ' MiseAJourAffichageBoutonAction reads EcranEnCours.
        EcranEnCours = newEcran
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                ' Affichage de la liste seule
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des ateliers", False, False, "")
                ' The list and the frame share grid row 1, so each state shows exactly one of
                ' them.
                fraCadreCentral.Visibility = Windows.Visibility.Collapsed
                grdListe.Visibility = Windows.Visibility.Visible
                Exit Select

            Case EtatEcran.CONSULTATION_FICHE
                ' Affichage de l'écran de consultation de la fiche
                txtbTitre.Text = TraitementChaines.Traduire("Fiche atelier", False, False, "")
                fraCadreCentral.Visibility = Windows.Visibility.Visible
                grdListe.Visibility = Windows.Visibility.Collapsed
                Exit Select

            Case EtatEcran.MODIFICATION
                ' Affichage de l'écran de modification de la fiche produit
                txtbTitre.Text = TraitementChaines.Traduire("Modification atelier", False, False, "")
                fraCadreCentral.Visibility = Windows.Visibility.Visible
                grdListe.Visibility = Windows.Visibility.Collapsed
                Exit Select

            Case EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Ajout atelier", False, False, "")
                fraCadreCentral.Visibility = Windows.Visibility.Visible
                grdListe.Visibility = Windows.Visibility.Collapsed
                Exit Select
        End Select

        ' Mise à jour de la liste de boutons
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Pour gérer le double clique sur un element
    ''' </summary>
    Private Sub LvElementsMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvElements.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Pas d'élément défini comme sélectionné dans la liste, on ... ne travaille pas
        If IsNothing(lvElements.SelectedItem) = True Then Return

        If ADMINISTRATEUR = True Then
            ' L'admin est supposé avoir les droits de modifier la liste, on opère donc un "Modifier" sur l'élement
            BtnModifierClick(sender, New Windows.RoutedEventArgs)

        Else
            ' Pas Admin?  Pas de droits et donc pas la possibilité de Modifier, on Affiche à la place
            BtnAfficherFicheClick(sender, New Windows.RoutedEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Leaving this page by navigation runs the same close logic as the close button; a False
    ''' result would cancel the navigation.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Setting a WithEvents field to Nothing detaches its handlers, so this close logic
        ' runs only on the first Navigating event.
        Dim navigationCourante As NavigationService = navigation
        navigation = Nothing
        If BtnFermerClick(Me,New Windows.RoutedEventArgs) = False Then
            e.Cancel = True
            navigation = navigationCourante
        End If
    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' NavigationService is only available once the page is loaded inside a navigation host.
        navigation = NavigationService
    End Sub
End Class
