Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation

''' <summary>
''' Settings page for price types with four screens (list, read-only record, edit, add). Edits go to
''' the copy TypePrixEnCours. They reach TypePrixSource and the database only on save.
''' </summary>
Public Class Param_Type_Prix

#Region "Attributs"
    ''' <summary>
    ''' Set only through AfficherEcran or after a successful add. Save, close and delete branch on
    ''' this value.
    ''' </summary>
    Dim EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Copy bound as DataContext. The text boxes write into it, never into the entity shown in the
    ''' list.
    ''' </summary>
    Dim TypePrixEnCours As TypePrix
    ''' <summary>
    ''' Entity from the list (tracked by Declarations.db) or, when adding, a new untracked object.
    ''' It is the reference for detecting changes.
    ''' </summary>
    Dim TypePrixSource As TypePrix
    Dim ParentPage As Param_Espece
#End Region

#Region "New()"
    Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent so the named controls exist. Titles set later in code are
        ' translated separately through Traduire.
        GestionApplication.TraduireForm(Me)
        'Initialisation bouton de la ligne du haut '
        ucBandeauButtons.InitParametrage()
        'Initialisation de l'objet TypePrix'
        TypePrixEnCours = New TypePrix()
        'Positionne le mode '
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        'Mise à jour des buttons d'action'
        MiseAJourAffichageBoutonAction()
        'Chargement initiale de données'
        ChargerListeElement()
    End Sub
#End Region

#Region "ChargerListeElement()"
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The query is deferred, so it runs when the ListView enumerates it. Each reload
            ' rereads the table, sorted by Nom.
            Dim query = From tp In Declarations.db.TypePrix Order By tp.Nom Select tp
            lvTypePrix.ItemsSource = query
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
#End Region

#Region "ActiverSaisie(bool index)"
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.txtNom.IsEnabled = boolAction
        txtNomCourt.IsEnabled = boolAction
    End Sub
#End Region

#Region "AjouterTypePrix()"
    ''' <summary>
    ''' Returns True only when validation and SubmitChanges both succeed. The order matters: values
    ''' are copied into TypePrixSource before InsertOnSubmit, so the inserted entity carries the
    ''' validated code and Statut 1.
    ''' </summary>
    Private Function AjouterTypePrix() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Test si toutes les données sont valides'
        If TypePrixEnCours.Valider(EcranEnCours) Then
            'Affecte le code'
            TypePrixEnCours.SetCodeTypePrix()
            'Positionne le statut de la ligne '
            TypePrixEnCours.Statut = 1
            'Maj de TypePrixSource par TypePrixEnCours'
            TypePrixSource.CopyFrom(TypePrixEnCours)
            'Ajout TypePrixSource à la db en mode non sauvegardé'
            Declarations.db.TypePrix.InsertOnSubmit(TypePrixSource)
            Try
                'Enregistre les modifications dans la db'
                Declarations.db.SubmitChanges()
                ' On failure the pending insert is discarded. Otherwise it would stay in the
                ' shared data context and be resubmitted by every later SubmitChanges.
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                'Repositionne la db dans l'état avant les opérations non sauvegardées '
                GestionBase.DiscardInsertsAndDeletes()
                TypePrixSource = New TypePrix()
            End Try
        End If
        Return False
    End Function

#End Region

#Region "ModifierTypePrix()"
    ''' <summary>
    ''' No InsertOnSubmit here: TypePrixSource came from the query, so copying into it is tracked
    ''' and SubmitChanges issues an update with Statut 2.
    ''' </summary>
    Private Function ModifierTypePrix() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Test si toutes les données sont valides '
        If TypePrixEnCours.Valider(EcranEnCours) Then
            'Positionne le statut de la ligne '
            TypePrixEnCours.Statut = 2
            'Maj de TypePrixSource par TypePrixEnCours'
            TypePrixSource.CopyFrom(TypePrixEnCours)
            Try
                'Enregistre les modifications dans la db'
                Declarations.db.SubmitChanges()
                ' On failure the pending updates are discarded so the shared context does not keep
                ' the rejected values.
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                'Repositionne la db dans l'état avant les opérations non sauvegardées '
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function
#End Region

#Region "SupprimerTypePrix()"
    ''' <summary>
    ''' Items are only marked here. The database changes at the single SubmitChanges below.
    ''' </summary>
    Private Sub SupprimerTypePrix()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim premierElem As Integer
        Dim MsgErreur As String = ""
        Try
            'Récupère l'objet de la sélection en cours dans la list voir Xaml '
            For Each oneItem In lvTypePrix.SelectedItems()
                If premierElem = 0 Then
                    'Marque à supprimer la ligne TypePrix, dans la db'
                    db.TypePrix.DeleteOnSubmit(CType(oneItem, TypePrix))
                Else
                    MsgErreur = MsgErreur & CType(oneItem, TypePrix).Nom + ControlChars.NewLine
                End If
            Next oneItem
            If MsgErreur <> "" Then
                Dim msgerr = TraitementChaines.Traduire("Impossible de supprimer types : ") & ControlChars.NewLine & MsgErreur & ControlChars.NewLine & TraitementChaines.Traduire("une espèce au moins en fait partie !")
                FunctionsApplication.MsgBox(msgerr)
            End If

            'insertion dans la db'
            db.SubmitChanges()
        Catch ex As Exception

            ' Discarding the pending deletes keeps the rows in the context when the delete is
            ' refused.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            'Repositionne la db dans l'état avant les opérations non sauvegardées '
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
#End Region

#Region "EnregistrerModifications()"
    ''' <summary>
    ''' Returns False only when a save fails. Other screen states skip saving, reload the list and
    ''' return True.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Suivant l'écran en cours gestion de la sauvegarde, et traitement en erreur'
        Select Case EcranEnCours
            Case Declarations.EtatEcran.MODIFICATION
                If ModifierTypePrix() Then
                    'Si la modification a bien été apportée, cache le bouton enregistrer'
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    'Quitte sans le recharge des données'
                    Return False
                End If
            Case Declarations.EtatEcran.AJOUT
                If AjouterTypePrix() Then
                    'Positionne le nouvel écran en cours, puis cache le bouton enregistrer'
                    EcranEnCours = Declarations.EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    'Quitte sans le recharge des données'
                    Return False
                End If
        End Select
        ' Reload so the list shows the saved values in Nom order.
        ChargerListeElement()
        'Indique que tous les enregistrements se sont bien déroulés'
        Return True
    End Function
#End Region

#Region "lvTypePrix_SelectionChanged()"
    Private Sub LvTypePrixSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles lvTypePrix.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'met à jour l'affichage des boutons à chaque changement de ligne dans l'affichage'
        MiseAJourAffichageBoutonAction()
    End Sub
#End Region

#Region "BtnEnregistrerClick(sender, e) Handles BtnEnregistrer.Click"
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Si modifications OK, simule un clic sur bouton retour'
        If EnregistrerModifications() = True Then BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub
#End Region

#Region "BtnAfficherFiche_click(sender, e) Handles lvTypePrix.Click"
    ''' <summary>
    ''' Read-only view: the fields are disabled and the required-field markers hidden.
    ''' </summary>
    Private Sub BtnAfficherFicheClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Affichage  '
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        'Désactive la possibilité de modifier les différentes données'
        ActiverSaisie(False)
        'Mise à jour du bouton de lancement d'évènement'
        MiseAJourAffichageBoutonAction()
        'Sauvegarde dans TypePrixSource avant traitement'
        TypePrixSource = CType(lvTypePrix.SelectedItem, TypePrix)
        'Création d'un nouvelle objet TypePrix'
        TypePrixEnCours.CopyFrom(TypePrixSource)
        'Défini les données à afficher'
        Me.DataContext = TypePrixEnCours
        'Masque la mise à jour des données car impossible'
        lblasterisqueNom.Visibility = Visibility.Collapsed
        lblasterisqueNomCourt.Visibility = Visibility.Collapsed
    End Sub
#End Region

#Region "BtnFermerClick(sender, e) Handles BtnFermer.Click"
    ''' <summary>
    ''' True lets the caller leave the current screen or page. False means the user cancelled or the
    ''' save failed, and the navigation handler then cancels navigation.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Récupère la source de l'appel'
        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                'Affichage du mode CONSULTATION '
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                'Mise à jour des buttons d'action '
                MiseAJourAffichageBoutonAction()
                Return True
            ' Only the real close button navigates home. When that navigation raises Navigating,
            ' this method is called again with Me as sender and returns True here, so navigation
            ' proceeds without a second prompt.
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                'Si appel par bouton fermer, retour à la page d'accueil'
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    'Retour à l'accueil'
                    NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                'Test si une modification a été apportée et propose alors de'
                If ModificationApportee() Then
                    ' Yes saves and falls through to the list. Cancel stays on the record. No
                    ' needs no rollback because edits went only to TypePrixEnCours.
                    Select Case FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?"), MsgBoxStyle.YesNoCancel)
                        'Propose si l'on veut sauvegarder les modifications '
                        Case MsgBoxResult.Yes
                            'Test si la sauvegarde se déroule sans erreur, sinon sort sans affichage'
                            If Not EnregistrerModifications() Then
                                ' A failed save keeps the user on the edit screen with the typed
                                ' values.
                                Return False
                            End If
                            'Sauvegarde si tout ok les modifcations'
                        Case MsgBoxResult.Cancel
                            Return False
                        Case Else
                            'Affichage du mode CONSULTATION '
                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                            'Supprime l'affichage des données en cours '
                            Me.DataContext = Nothing
                            'Quitte la fonction sans enregistrer, retour sur écran liste'
                            Return True
                    End Select
                End If
                'Affichage du mode CONSULTATION '
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                'Sort de la fonction '
                Return True
        End Select
        ' Reached after the close button navigates home from the list.
        Return True
    End Function
#End Region

#Region "BtnSupprimerClick(sender, e) Handles BtnSupprimer.Click"
    ''' <summary>
    ''' TypePrixSource is set to the first selected item, for the single-item message.
    ''' </summary>
    Private Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Sauvegarde dans TypePrixSource avant traitement'
        TypePrixSource = CType(lvTypePrix.SelectedItem, TypePrix)
        Dim rep As MsgBoxResult
        If lvTypePrix.SelectedItems.Count = 1 Then
            rep = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & ControlChars.NewLine & ControlChars.NewLine & TypePrixSource.Nom, MsgBoxStyle.Question + MsgBoxStyle.YesNo)
        Else
            ' Builds one message. For selected "A" and "B" it is the question, a blank line, then
            ' "A", "B", each on its own line.
            rep = FunctionsApplication.MsgBox(lvTypePrix.SelectedItems.Cast(Of TypePrix)().Aggregate(TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?") & ControlChars.NewLine & ControlChars.NewLine, Function(current As String, item As TypePrix) current + (item.Nom + ControlChars.NewLine)), MsgBoxStyle.Question + MsgBoxStyle.YesNo)
        End If
        Select Case rep
            Case MsgBoxResult.Yes
                SupprimerTypePrix()
                ' The deleted record can no longer be edited, so the page returns to the list.
                If EcranEnCours = Declarations.EtatEcran.MODIFICATION Then
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                End If
                'Recharge la liste avec les données sauvegardées'
                ChargerListeElement()
                'Supprime l'affichage des données en cours'
                Me.DataContext = Nothing
        End Select
    End Sub
#End Region

#Region "BtnModifierClick(sender, e) Handles BtnModifier.Click"
    ''' <summary>
    ''' A fresh TypePrix per edit, so leaving without saving leaves the tracked entity and the list
    ''' untouched.
    ''' </summary>
    Private Sub BtnModifierClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Création d'un nouvelle objet TypePrix'
        TypePrixEnCours = New TypePrix()
        'Sauvegarde dans TypePrixSource avant traitement'
        TypePrixSource = CType(lvTypePrix.SelectedItem, TypePrix)
        'Attribue à TypePrixEnCours les données TypePrixSource afin de travailler'
        TypePrixEnCours.CopyFrom(TypePrixSource)
        'Défini les données à afficher'
        Me.DataContext = TypePrixEnCours
        'Affichage du mode MODIFICATION '
        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        'Active la possibilité de modifier les différentes données'
        ActiverSaisie(True)
        'focus sur première case de saisie'
        txtNom.Focus()
        'Affiche la mise à jour des données car possible'
        lblasterisqueNom.Visibility = Visibility.Visible
        lblasterisqueNomCourt.Visibility = Visibility.Visible

    End Sub
#End Region

#Region "BtnAjouterClick(sender, e) Handles BtnAjouter.Click"
    Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Créer un nouvel objet TypePrix'
        TypePrixEnCours = New TypePrix()
        ' Comparing against a blank object makes any typed value count as a change. This object is
        ' tracked only once AjouterTypePrix calls InsertOnSubmit.
        TypePrixSource = New TypePrix()
        'Défini les données à afficher'
        Me.DataContext = TypePrixEnCours
        'Affichage du mode AJOUT '
        AfficherEcran(Declarations.EtatEcran.AJOUT)
        'Active la possibilité de saisir les différentes données'
        ActiverSaisie(True)
        'focus sur première case de saisie '
        txtNom.Focus()

        'mise à jour d'affichage'
        MiseAJourAffichageBoutonAction()

        'Affiche la mise à jour des données car possible'
        lblasterisqueNom.Visibility = Visibility.Visible
        lblasterisqueNomCourt.Visibility = Visibility.Visible
    End Sub
#End Region

#Region "textbox.TextChanged()"
    'Affiche ou masque le bouton EnregistrerModifications lorsqu'une données est modifiée  '
    Private Sub TxtNomTextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtNom.TextChanged, txtNomCourt.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The bindings push each keystroke into TypePrixEnCours. Returning to the original values
        ' hides the save button again.
        If ModificationApportee() Then
            'Affiche le bouton enregistrer car modification apportée'
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            'Cache le bouton enregistrer car aucune modif apportée'
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
#End Region

#Region "ModificationApportee()"
    ''' <summary>
    ''' Compares the copy with TypePrixSource, not with the database. TypePrixSource must be set
    ''' before this is called.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Retourne le résultat de la comparaison entre le contenu de TypePrixEnCours et TypePrixSource '
        Return Not (TypePrixEnCours.EstEgal(TypePrixSource))
    End Function

#End Region

#Region "MiseAJourAffichageBoutonAction()"
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' SelectedIndex is -1 when nothing is selected, which lets the banner hide record-specific
        ' buttons.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvTypePrix.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub
#End Region

#Region "Ecran.Affichage"
    'Défini les composantes à afficher en fonction de l'écran'
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Positionne l'indication de l'écran en cours '
        EcranEnCours = newEcran
        'Affiche les infos suivant le type '
        Select Case EcranEnCours
            '======================= CONSULTATION LIST ==================================================================================='
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                'Affichage du titre '
                Me.txtbTitre.Text = TraitementChaines.Traduire("Gestion des types prix")
                'Affiche la liste '
                Me.grdListe.Visibility = Visibility.Visible
                'Masque la fiche type prix'
                Me.grdFiche.Visibility = Visibility.Collapsed
                '======================= CONSULTATION FICHE =================================================================================='
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                'Affichage du titre '
                txtbTitre.Text = TraitementChaines.Traduire("Fiche type prix")
                'Masque la liste '
                grdListe.Visibility = Visibility.Collapsed
                'Affiche la fiche type prix'
                grdFiche.Visibility = Visibility.Visible
                '======================= MODIFICATION ========================================================================================'
            Case Declarations.EtatEcran.MODIFICATION
                'Affichage du titre '
                txtbTitre.Text = TraitementChaines.Traduire("Modification type prix")
                'Masque la liste '
                grdListe.Visibility = Visibility.Collapsed
                'Affiche la fiche type prix'
                grdFiche.Visibility = Visibility.Visible
                '======================= AJOUT =============================================================================================='
            Case Declarations.EtatEcran.AJOUT
                'Affichage du titre '
                txtbTitre.Text = TraitementChaines.Traduire("Ajout type prix")
                'Masque la liste '
                grdListe.Visibility = Visibility.Collapsed
                'Affiche la fiche type prix'
                grdFiche.Visibility = Visibility.Visible
        End Select
        'Mise à jour des buttons d'action '
        MiseAJourAffichageBoutonAction()
    End Sub

#End Region

#Region "BtnAfficherFiche_Click(sender, e) Handles lvTypePrix.MouseDoubleClick"
    ''' <summary>
    ''' Administrators open the record in edit mode, others read-only. A double-click on an empty
    ''' area leaves no selection and does nothing.
    ''' </summary>
    Private Sub LvTypePrixMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lvTypePrix.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Si aucun élément dans la listeView avec le focus on sort'
        If IsNothing(lvTypePrix.SelectedItem) Then Exit Sub
        'Lance l'évènement pour double clic permettant '
        If administrateur = True Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If
    End Sub
#End Region

#Region "NavigationService()"
    'On s'accroche à l'événement de déchargement de la page'
    Dim WithEvents navigation As NavigationService

    ''' <summary>
    ''' Any navigation away goes through the close logic, so unsaved edits raise the save prompt.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Si l'utilisateur décide d'annuler la navigation, alors'
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            ' Cancelling keeps the page with its edits.
            e.Cancel = True
        Else
            'On se décroche de l'événement de chargement/déchargement de la page'
            navigation = Nothing
        End If
    End Sub

    'Quand la page est créée, on s'accroche à l'événement de chargement/déchargement
    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' NavigationService is available only once the page is hosted, so it cannot be read in the
        ' constructor. Setting the WithEvents field to Nothing later unhooks Navigating.
        navigation = NavigationService
    End Sub
#End Region


End Class
