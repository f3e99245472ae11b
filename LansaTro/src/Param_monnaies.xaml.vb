' Manages currencies in a WPF page that switches between a list view and a detail form according
' to the EcranEnCours state. AfficherEcran sets that state, swaps the visible grid and title, and
' refreshes the button strip. Each toolbar handler then moves between the list, read-only fiche,
' edit and add states, and binds the form through DataContext to what the view model returns.
' Typing in the fields shows or hides the Save button through ModificationApportee. BtnFermerClick
' is the single exit path, used by the Close button, by a successful save and by page navigation,
' and it decides whether to prompt, save, return to the list or close the host window.
Imports System.Windows
Imports System.Windows.Navigation
Imports System.Linq

Partial Public Class Param_monnaies

  ''' <summary>
  ''' Current screen state, which every handler branches on; only AfficherEcran and the switch after
  ''' a successful add change it.
  ''' </summary>
  Private EcranEnCours As Declarations.EtatEcran
  ''' <summary>
  ''' Set only by Init. When not Nothing, the page was opened from a Param_Pays page, so closing
  ''' from edit or add refreshes that page's currency list and closes the host window instead of
  ''' returning to the list.
  ''' </summary>
  Private ParentPage As Param_Pays
  ''' <summary>
  ''' Declared WithEvents so the Navigating handler below fires; it is assigned on Loaded and
  ''' cleared once a navigation is allowed.
  ''' </summary>
  Private WithEvents navigation As NavigationService
  Private ViewModel As New MonnaieViewModel

#Region "Initialisation"

  Public Sub New()
    ' Cet appel est requis par le concepteur.
    InitializeComponent()

    ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
    GestionApplication.TraduireForm(Me)
    Me.ucBandeauButtons.InitParametrage()
    ' Start in list mode so the list grid is shown and the form hidden before the currencies are
    ' loaded.
    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
    MiseAJourAffichageBoutonAction()
    ChargerListeElement()
  End Sub

  Public Sub Init(ByVal page As Param_Pays)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    Me.ParentPage = page
    ' Opening from a country page goes straight into add mode with an empty currency.
    BtnAjouterClick(Me.ucBandeauButtons, New RoutedEventArgs)
  End Sub

  ''' <summary>
  ''' Charge les éléments/
  ''' </summary>
  Private Sub ChargerListeElement()
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    Try
      ' GetListeElements is called on the type, not on the ViewModel instance; a failure is logged
      ' and leaves the previous ItemsSource in place.
      Me.lvMonnaie.ItemsSource = MonnaieViewModel.GetListeElements()
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
    End Try
  End Sub
#End Region

#Region "Gestion écran"

  ''' <summary>
  ''' Active/Désactive la saisie sur les contrôles
  ''' </summary>
  ''' <param name="boolAction">Valeur pour activer (True)/désactiver (False)</param>
  Private Sub ActiverSaisie(ByVal boolAction As Boolean)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    'Saisie
    Me.txtNom.IsEnabled = boolAction
    Me.txtSymbole.IsEnabled = boolAction
    Me.txtCodeISO.IsEnabled = boolAction
  End Sub

  ''' <summary>
  ''' Enregistre les modifications dans la base de données
  ''' </summary>
  Private Function EnregistrerModifications() As Boolean
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' Only the edit and add states save; in the consultation states nothing is written, the list
    ' is still reloaded and True is returned.
    Select Case EcranEnCours
      Case Declarations.EtatEcran.MODIFICATION
        If ViewModel.ModifierElement() Then
          Me.ucBandeauButtons.CacherBtnEnregistrer()
        Else
          Return False
        End If
      Case Declarations.EtatEcran.AJOUT
        If ViewModel.AjouterElement() Then
          ' After a successful add the state becomes edit, so a later save calls ModifierElement
          ' rather than AjouterElement again.
          EcranEnCours = Declarations.EtatEcran.MODIFICATION
          Me.ucBandeauButtons.CacherBtnEnregistrer()
        Else
          Return False
        End If
    End Select

    'Mise à jour liste
    ChargerListeElement()

    Return True
  End Function

  Private Sub LvMonnaieSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvMonnaie.SelectionChanged
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' Selection changes refresh the toolbar because the button display depends on the selected
    ' index.
    MiseAJourAffichageBoutonAction()
  End Sub

#End Region

#Region "Evenements (Menu l'écran)"
  ''' <summary>
  ''' Bouton pour enregistrer les valeurs saisies en base
  ''' </summary>
  Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    ' Closing after a save runs BtnFermerClick in the state left by the save, which for an add is
    ' now edit.
    If EnregistrerModifications() Then
      BtnFermerClick(Me.ucBandeauButtons, New RoutedEventArgs)
    End If
  End Sub

  ''' <summary>
  ''' Bouton pour afficher la fiche de détail d'une monnaie
  ''' </summary>
  Private Sub BtnAfficherFicheClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
    ActiverSaisie(False)
    MiseAJourAffichageBoutonAction()

    ' The form binds to the value OpenMonnaie returns for the selected row.
    Me.DataContext = ViewModel.OpenMonnaie(CType(lvMonnaie.SelectedItem, Monnaie))

    'Masquer les astérisques 
    Me.lblasterisqueNom.Visibility = Windows.Visibility.Hidden
    Me.lblasterisqueSymbole.Visibility = Windows.Visibility.Hidden
    Me.lblasterisqueCodeISO.Visibility = Windows.Visibility.Hidden

  End Sub

  ''' <summary>
  ''' Bouton pour fermer la page actuelle (Et pour revenir sur une page précédente)
  ''' </summary>
  Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    ' Returns False to keep the user on the page (save failed or Cancel chosen); the other paths
    ' return True, which also lets a pending navigation proceed.
    Select Case EcranEnCours
      Case Declarations.EtatEcran.CONSULTATION_FICHE
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        Return True
      Case Declarations.EtatEcran.CONSULTATION_LISTE
        'Redirige vers la page d'accueil si le click vient du BandeauButtons
        If sender.Equals(ucBandeauButtons.btnFermer) Then
          NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        Else
          Return True
        End If
      Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
        If ModificationApportee() Then
          Dim dialogResult As Integer
          ' Yes saves and then falls through to the close logic after this If; Cancel keeps the
          ' page; any other answer discards the changes.
          dialogResult = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
          Select Case dialogResult
            Case MessageBoxResult.Yes
              If EnregistrerModifications() Then
              Else
                Return False
              End If
            Case MessageBoxResult.Cancel
              Return False
            Case Else
              'Reagir avec plus de précision à la valeur renvoyée.
              If Not IsNothing(ParentPage) Then
                'Fermer la fenêtre sans demander confirmation
                Dim fermerSansConfirmation As Boolean = True
                ' When opened through Init, the page must be the direct content of a Window, or
                ' this cast fails.
                Dim atelierWindow As Window = DirectCast(Me.Parent, Window)
                atelierWindow.Close()
                Return True
              Else
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                Me.DataContext = Nothing
                Return True
              End If
          End Select
        Else
          ' With no pending changes, the parent's list is reloaded before its window closes;
          ' standalone, the list is shown again and the form cleared.
          If Not IsNothing(ParentPage) Then
            ParentPage.ChargerListeMonnaie()
            'Fermer la fenêtre sans demander confirmation
            Dim fermerSansConfirmation As Boolean = True
            Dim atelierWindow As Window = DirectCast(Me.Parent, Window)
            atelierWindow.Close()
            Return True
          Else
            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            Me.DataContext = Nothing
            Return True
          End If
        End If

        ' Reached only after Yes with a successful save: standalone returns to the list, otherwise
        ' the parent list is refreshed and the host window closed.
        If IsNothing(ParentPage) Then
          AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
          Return True
        Else
          ParentPage.ChargerListeMonnaie()
          Dim parentWindow As Window = DirectCast(Me.Parent, Window)
          parentWindow.Close()
          Return True
        End If
    End Select

    ' Reached after the Close button navigates to the empty page, and for any state not listed
    ' above.
    Return True
  End Function

  ''' <summary>
  ''' Bouton pour supprimer la sélection
  ''' </summary>
  Private Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    Dim textMessage As String
    ' One selected row shows its name; otherwise Aggregate appends each selected name followed by
    ' a line break. For example, Euro and Dollar give the prompt, two blank lines, then Euro and
    ' Dollar on separate lines.
    If lvMonnaie.SelectedItems.Count = 1 Then
      textMessage = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & CType(lvMonnaie.SelectedItem, Monnaie).Nom
    Else
      textMessage = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf
      textMessage = lvMonnaie.SelectedItems.Cast(Of Monnaie)().Aggregate(textMessage, Function(current As String, item As Monnaie) current & item.Nom & vbCrLf)
    End If

    ' The result is compared to vbYes; any other answer leaves the data untouched.
    Dim resultMessageBox As Integer = FunctionsApplication.MsgBox(textMessage, vbQuestion + vbYesNo, Nothing)
    If resultMessageBox = vbYes Then
      ViewModel.SupprimerElement(lvMonnaie.SelectedItems, False)
      ' Only the edit state is sent back to the list; other states keep their current grid.
      If EcranEnCours = Declarations.EtatEcran.MODIFICATION Then
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
      End If

      'Mise à jour de la liste
      ChargerListeElement()

      'Blanchir la fiche
      Me.DataContext = Nothing
    End If

  End Sub

  Private Sub BtnModifierClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    Me.DataContext = ViewModel.OpenMonnaie(CType(lvMonnaie.SelectedItem, Monnaie))

    ' Edit mode enables the three fields; the Save button is shown by TxtChampTextChanged once
    ' ModificationApportee reports a change.
    AfficherEcran(Declarations.EtatEcran.MODIFICATION)
    ActiverSaisie(True)

    'On donne le focus à un champ
    txtNom.Focus()

    'Afficher les astérisques 
    Me.lblasterisqueNom.Visibility = Windows.Visibility.Visible
    Me.lblasterisqueSymbole.Visibility = Windows.Visibility.Visible
    Me.lblasterisqueCodeISO.Visibility = Windows.Visibility.Visible

  End Sub

  Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' A fresh currency from the view model becomes the form's data before the switch to add mode.
    Me.DataContext = ViewModel.CreateNewMonnaie()
    AfficherEcran(Declarations.EtatEcran.AJOUT)
    ActiverSaisie(True)

    'On donne le focus à un champ
    txtNom.Focus()

    MiseAJourAffichageBoutonAction()

    'Afficher les astérisques 
    Me.lblasterisqueNom.Visibility = Windows.Visibility.Visible
    Me.lblasterisqueSymbole.Visibility = Windows.Visibility.Visible
    Me.lblasterisqueCodeISO.Visibility = Windows.Visibility.Visible
  End Sub

  ''' <summary>
  ''' Shared by the three fields: after each text change, including one caused by rebinding, the
  ''' Save button is shown only while ModificationApportee is True.
  ''' </summary>
  Private Sub TxtChampTextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtSymbole.TextChanged, txtCodeISO.TextChanged
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    If ModificationApportee() Then
      ucBandeauButtons.AfficherBtnEnregistrer()
    Else
      ucBandeauButtons.CacherBtnEnregistrer()
    End If
  End Sub

  ''' <summary>
  ''' Regarde quelles modifications ont été apportées
  ''' </summary>
  Private Function ModificationApportee() As Boolean
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' The list and the read-only fiche never count as modified, so text set by binding there never
    ' offers Save or a save prompt.
    If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
      Return False
    End If

    Return ViewModel.ModificationApportee()
  End Function

  Private Sub MiseAJourAffichageBoutonAction()
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    ' SelectedIndex is -1 when nothing is selected, and the button strip receives it as is.
    ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvMonnaie.SelectedIndex, Declarations.Location.MONDIAL)
  End Sub

  ''' <summary>
  ''' Affiche les contrôles de saisie
  ''' </summary>
  ''' <param name="newEcran">Ecran à afficher</param>
  Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' The state is stored before the switch so the toolbar refresh at the end sees the new state.
    EcranEnCours = newEcran

    Select Case EcranEnCours
      Case Declarations.EtatEcran.CONSULTATION_LISTE
        Me.txtbTitre.Text = TraitementChaines.Traduire("Gestion des monnaies", False, False, "")
        Me.grdListe.Visibility = Windows.Visibility.Visible
        Me.grdFiche.Visibility = Windows.Visibility.Hidden
      Case Declarations.EtatEcran.CONSULTATION_FICHE
        Me.txtbTitre.Text = TraitementChaines.Traduire("Fiche monnaie", False, False, "")
        Me.grdListe.Visibility = Windows.Visibility.Hidden
        Me.grdFiche.Visibility = Windows.Visibility.Visible
      Case Declarations.EtatEcran.MODIFICATION
        Me.txtbTitre.Text = TraitementChaines.Traduire("Modification monnaie", False, False, "")
        Me.grdListe.Visibility = Windows.Visibility.Hidden
        Me.grdFiche.Visibility = Windows.Visibility.Visible
      Case Declarations.EtatEcran.AJOUT
        Me.txtbTitre.Text = TraitementChaines.Traduire("Ajout monnaie", False, False, "")
        Me.grdListe.Visibility = Windows.Visibility.Hidden
        Me.grdFiche.Visibility = Windows.Visibility.Visible
    End Select

    MiseAJourAffichageBoutonAction()
  End Sub

#End Region

#Region "Evenements (Menu ajout de produit)"

  Private Sub LvMonnaieMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvMonnaie.MouseDoubleClick
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' Double-click opens the read-only fiche for non-administrators and the edit form for
    ' administrators.
    If IsNothing(lvMonnaie.SelectedItem) Then
      Exit Sub
    Else
      If Not Declarations.ADMINISTRATEUR Then
        BtnAfficherFicheClick(sender, New Windows.RoutedEventArgs)
      Else
        BtnModifierClick(sender, New Windows.RoutedEventArgs)
      End If
    End If
  End Sub

#End Region

#Region "Evènement de la page"

  Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' Leaving the page runs the same close logic; a False result (failed save or Cancel) cancels
    ' the navigation.
    If Not BtnFermerClick(Me, New RoutedEventArgs) Then
      e.Cancel = True
    Else
      ' Clearing the WithEvents field unhooks this handler so the accepted navigation is not
      ' processed again.
      navigation = Nothing
    End If
  End Sub

  Private Sub ParamAtelierLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    ' The page's NavigationService is captured once the page is loaded, which hooks its Navigating
    ' event.
    navigation = NavigationService
  End Sub

#End Region

End Class
