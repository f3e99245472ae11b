#Region " Imports "

Imports System.Data.Linq.SqlClient
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Navigation
Imports System.Reflection
#End Region ' Imports

Partial Public Class Param_Usine
    Inherits Page

#Region " Attributes "

    '******************************************
    Private EcranEnCours As EtatEcran
    ''' <summary>
    ''' Edited copy bound to the form; changes go here first so leaving without saving leaves the
    ''' listed entity untouched.
    ''' </summary>
    Private UsineEnCours As Usine
    ''' <summary>
    ''' Entity that is saved: the selected list item (edit, fiche, delete) or a new Usine (add).
    ''' Comparing it with UsineEnCours drives the save button and the unsaved-changes prompt.
    ''' </summary>
    Private UsineSource As Usine
    '******************************************

    ' Gestion navigation entre pages
    '******************************************
    Private ParentPage As Param_Atelier
    '******************************************

#End Region ' Attributes

#Region " Properties "

    ' Permet de retour sur la page appelante dirrectement
    '******************************************
    Private WithEvents navigation As System.Windows.Navigation.NavigationService
    '******************************************

#End Region ' Properties

#Region " Constructors "

    Public Sub New()
        Me.InitializeComponent()

        ' Insert code required on object creation below this point.

        'Traduction des libelées de la page
        TraduireForm(Me)

        ucBandeauButtons.InitParametrage()

        ' Initialisation variables globales
        UsineEnCours = New Usine

        ' Afficher demarrage sur la liste
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)

        ' Mise à jour bandeau vertical
        MiseAJourAffichageBoutonAction()

        ChargerListeElement()
        ChargerListePays()
        ChargerListeRegions()
    End Sub

#End Region ' Constructors

#Region " Methods "

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Try
            ' LINQ to SQL defers the query until the list enumerates it. Items come from db, so
            ' the entity later copied into is the one SubmitChanges sends.
            Dim usines = From us In db.Usine Order By us.Nom
            lvUsine.ItemsSource = usines

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Every editable field must be listed here, or it stays editable in the read-only fiche.
    ''' </summary>
    Private Sub ActiverSaisie(boolAction As Boolean)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' saisies utilisateur
        txtNom.IsEnabled = boolAction
        txtAdresse1.IsEnabled = boolAction
        txtAdresse2.IsEnabled = boolAction
        txtAdresse3.IsEnabled = boolAction
        txtCodePostal.IsEnabled = boolAction
        cboPays.IsEnabled = boolAction
        cboRegion.IsEnabled = boolAction
        txtTelephone.IsEnabled = boolAction
        txtFax.IsEnabled = boolAction
        txtEmail.IsEnabled = boolAction
        txtVille.IsEnabled = boolAction

        txtDeduction.IsEnabled = boolAction

    End Sub

    Private Function AjouterUsine() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Sauvegarde dans la base de donnees
        '************************************

        If UsineEnCours.Valider(EcranEnCours) Then
            ' Definition code au format XNNNN
            UsineEnCours.SetCodeUsine()

            UsineEnCours.Statut = 1

            'Detection si copie manuelle à faire ou non
            UsineSource.CopyFrom(UsineEnCours)

            ' Ajouter element dans collection
            db.Usine.InsertOnSubmit(UsineSource)
            Try
                db.SubmitChanges()
                Return True

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                ' On failure False is returned, so the screen stays in AJOUT and the user can save
                ' again.
                DiscardInsertsAndDeletes()
            End Try
        End If

        Return False

    End Function

    Private Function ModifierUsine() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Sauvegarde dans la base de donnees
        '************************************

        If UsineEnCours.Valider(EcranEnCours) Then
            UsineEnCours.Statut = 2

            'Detection si copie manuelle à faire ou non
            UsineSource.CopyFrom(UsineEnCours)

            Try
                ' Works only because UsineSource came from db.Usine through the list; the copy
                ' made above is what gets written.
                db.SubmitChanges()
                Return True

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                DiscardUpdates()
            End Try
        End If

        Return False

    End Function

    ''' <summary>
    ''' Public, unlike the other loaders, so the country list can be reloaded from outside this
    ''' page.
    ''' </summary>
    Public Sub ChargerListePays()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Try
            ' Vider avant de recharger
            cboPays.ItemsSource = Nothing
            ' Clearing first makes the combo rebind even when the same collection instance comes
            ' back, since assigning an identical ItemsSource raises no change.
            cboPays.ItemsSource = PaysViewModel.GetListeElements()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    Public Sub ChargerListeRegions()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Try
            ' Vider avant de recharger
            cboRegion.ItemsSource = Nothing

            Dim listeRegions = RegionModel.GetListeElements(False)
            cboRegion.ItemsSource = listeRegions

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Select Case EcranEnCours
            Case EtatEcran.MODIFICATION
                If ModifierUsine() Then
                    ' Hidden only after a successful save, so a failed one leaves the button
                    ' available to retry.
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case EtatEcran.AJOUT
                ' After the insert, UsineSource is the inserted entity, so a later save in
                ' MODIFICATION updates that same row.
                If AjouterUsine() Then
                    'Reste en modification pour eviter des pbs d'insertion en multicliquant sur enregistrer
                    EcranEnCours = EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        'mise a jour de la liste
        ChargerListeElement()

        Return True
    End Function

#End Region

#Region " Event Controls "

    Private Sub LvUsineSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvUsine.SelectionChanged
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        'Gestion enabled/disabled du bouton ajout produit
        MiseAJourAffichageBoutonAction()

    End Sub

#End Region ' Event Controls

#Region " Event Bandeau Gestion "

    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Enregistrer les modifications
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If

    End Sub

    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Affichage de l'ecran fiche
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)

        ' Lecture seule : pas de saisie utilisateur possible
        ActiverSaisie(False)

        ' Desaciver modification et suppression
        MiseAJourAffichageBoutonAction()

        ' Utiliser une copie de elementEnCours pour permettre l'annulation des modifs
        UsineSource = lvUsine.SelectedItem
        ' Edits land on UsineEnCours, not on the list entity, so closing the read-only fiche needs
        ' no undo.
        UsineEnCours.CopyFrom(UsineSource)
        Me.DataContext = UsineEnCours

        ' Required-field markers are shown only while input is enabled.
        lblasterisqueNom.Visibility = Windows.Visibility.Hidden
        lblasterisquePays.Visibility = Windows.Visibility.Hidden
        lblasterisqueRegion.Visibility = Windows.Visibility.Hidden

    End Sub

    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                ' Retour a l'ecran liste
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)

                ' Mise à jour bandeau vertical
                MiseAJourAffichageBoutonAction()
                Return True

            Case EtatEcran.CONSULTATION_LISTE
                ' Only the real close button navigates away. Calls from Navigating (sender Me) or
                ' from a save (sender ucBandeauButtons) return True without navigating; otherwise
                ' Navigate would raise Navigating, which calls back in here.
                If (sender.Equals(ucBandeauButtons.btnFermer)) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)

                Else
                    Return True
                End If

            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT
                ' ******
                If ModificationApportee() Then
                    Dim iResult As Integer
                    ' vbOKCancel (1) + vbAbortRetryIgnore (2) = 3, which is vbYesNoCancel, so the
                    ' answer is vbYes, vbNo or vbCancel.
                    iResult = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées  ", False, False, ""), vbOKCancel + vbAbortRetryIgnore + MsgBoxStyle.Question, Nothing)

                    ' A failed save returns False, which keeps the form open and, when called from
                    ' Navigating, cancels the navigation.
                    If iResult = vbYes Then
                        ' Selection de Oui 
                        If Not EnregistrerModifications() Then
                            Return False
                        End If

                    ElseIf iResult = vbCancel Then
                        ' Selection de annuler
                        Return False

                    Else
                        ' selection de non 
                        ' Retour a l'ecran liste
                        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                        ' Answering No returns here, before the ParentPage handling, so the host
                        ' window is never closed on this path.
                        Me.DataContext = Nothing

                        ' Annulation des modifications en cours
                        Return True
                    End If
                End If

                ' ******
                ' Gestion de l'envoi vers la page parametrage
                If IsNothing(ParentPage) Then
                    ' Retour a l'ecran liste a partir d'un appel en parametrage
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                    Return True
                Else
                    ' The CType fails unless this page is the direct Content of a Window.
                    Dim fenetre As Window = CType(Me.Parent, Window)
                    fenetre.Close()
                End If

        End Select

        'gestion des élement parent
        Return True
    End Function

    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Recuperer l'element a supprimer
        UsineSource = CType(lvUsine.SelectedItem, Usine)

        ' Suppressions des éléments
        Dim strMessage As String
        ' SelectionMode is Extended. UsineSource is only the first selected item; with no
        ' selection the count is 0 and the multi-item message is built from an empty list.
        If lvUsine.SelectedItems.Count = 1 Then
            strMessage = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") + vbNewLine + vbNewLine + UsineSource.Nom
        Else
            strMessage = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") + vbNewLine + vbNewLine
            ' Appends each selected name on its own line, e.g. "A" and "B" give message + "A" +
            ' newline + "B" + newline.
            strMessage = lvUsine.SelectedItems.Cast(Of Usine)().Aggregate(strMessage, Function(current As String, item As Usine) current + item.Nom + vbNewLine)
        End If

        Dim iResult As Integer = MsgBox(strMessage, vbYesNo + vbQuestion, Nothing)

        If iResult = vbYes Then
            ' L'utilisate a choisi de supprimer
            Try
                db.Usine.DeleteAllOnSubmit(lvUsine.SelectedItems.Cast(Of Usine)().ToList())
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                DiscardInsertsAndDeletes()
            End Try

            ' Si supprimer depuis fiche , retour ecran liste
            If EcranEnCours = EtatEcran.MODIFICATION Then
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            End If
            ' *****

            ' Renvoi liste rafraichie
            ChargerListeElement()
        End If

        ' Supprimer données formulaire
        Me.DataContext = Nothing
    End Sub

    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Utiliser copie pour mise en place de la modif
        '**********************************************
        UsineEnCours = New Usine
        UsineSource = CType(lvUsine.SelectedItem, Usine)
        UsineEnCours.CopyFrom(UsineSource)
        Me.DataContext = UsineEnCours

        ' Affichage de l'ecran de modification
        AfficherEcran(EtatEcran.MODIFICATION)

        ' Lecture / ecriture possible pour permettre la saisie utilisateur
        ActiverSaisie(True)

        'Focus sur la ligne afin d'eviter les erreurs sur le bandeau mal affcihé sinon
        txtNom.Focus()

        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisquePays.Visibility = Windows.Visibility.Visible
        lblasterisqueRegion.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Initialisation d'un nouvel objet
        '**********************************************
        UsineEnCours = New Usine
        ' An empty Usine is the baseline, so the save button appears only once a field differs
        ' from a blank record. It is also the object that gets inserted.
        UsineSource = New Usine
        Me.DataContext = UsineEnCours

        ' Affichage de l'ecran de modification
        AfficherEcran(EtatEcran.AJOUT)

        ' Lecture / ecriture possible pour permettre la saisie utilisateur
        ActiverSaisie(True)

        'Focus sur la ligne afin d'eviter les erreurs sur le bandeau mal affcihé sinon
        txtNom.Focus()

        ' Mise à jour bandeau vertical
        MiseAJourAffichageBoutonAction()

        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisquePays.Visibility = Windows.Visibility.Visible
        lblasterisqueRegion.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Every bound field must be in this Handles list, or editing it alone won't show the save
    ''' button.
    ''' </summary>
    Private Sub TxtChampsTextChanged(sender As Object, e As Object) Handles txtNom.TextChanged, txtDeduction.TextChanged, cboPays.SelectionChanged, cboRegion.SelectionChanged, txtAdresse1.TextChanged, txtAdresse2.TextChanged, txtAdresse3.TextChanged, txtVille.TextChanged, txtCodePostal.TextChanged, txtTelephone.TextChanged, txtFax.TextChanged, txtEmail.TextChanged
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Affichage ou non du bouton enregistrer
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

#End Region ' Event Bandeau Gestion

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' UsineSource is Nothing until a fiche, edit, add or delete sets it, so the result before
        ' that depends on EstEgal.
        Return Not (UsineEnCours.EstEgal(UsineSource))

    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' SelectedIndex is -1 when nothing is selected.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvUsine.SelectedIndex, Location.MONDIAL)

    End Sub

    ''' <summary>
    ''' The state is set before the button bar is refreshed, so the bar always reflects the new
    ''' screen.
    ''' </summary>
    Private Sub AfficherEcran(newEcran As EtatEcran)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Incrementer etat ecran
        EcranEnCours = newEcran

        ' Gestion du titre
        '*****************
        Select Case EcranEnCours

            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = Traduire("Gestion des usines", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Hidden

            Case EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traduire("Fiche usine", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible

            Case EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification usine", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible

            Case EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout usine", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible

        End Select

        'Gestion enabled/disabled du bouton ajout produit
        MiseAJourAffichageBoutonAction()

    End Sub

#Region " Traitement Ajout / Modif Pays "

    Private Sub BtnAjouterPaysClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterPays.Click
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim frame As Param_Pays = New Param_Pays()

        ' Lui dire qui est son parent
        frame.Init(Me)

        Dim fenetre As New WindowVide
        fenetre.Owner = MyMainWindow
        fenetre.Content = frame
        ' ShowDialog blocks until the dialog closes; Owner keeps it above the main window.
        fenetre.ShowDialog()

    End Sub

#End Region ' Traitement Ajout / Modif Pays

    Private Sub LvUsineMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvUsine.MouseDoubleClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Both handlers read lvUsine.SelectedItem, so a double-click with nothing selected does
        ' nothing.
        If IsNothing(lvUsine.SelectedItem) Then
            Exit Sub
        End If

        ' Administrators open the record for editing; other users get the read-only fiche.
        If ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs)

        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)

        End If
    End Sub

    Private Sub BtnAjouterRegionClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterRegion.Click
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim frame As Param_Region = New Param_Region

        ' Lui dire qui est son parent
        frame.Init(Me)

        Dim fenetre As New WindowVide
        fenetre.Owner = MyMainWindow
        fenetre.Content = frame
        fenetre.ShowDialog()

    End Sub

    ' Gestion navigation entre pages
    '******************************************
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        ' Every navigation away from the page runs the close logic, so the unsaved-changes prompt
        ' also guards host navigation. Setting navigation to Nothing detaches this WithEvents
        ' handler once leaving is allowed.
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Raccourci vers le bouton Fermer
        If BtnFermerClick(Me, New RoutedEventArgs) = False Then
            ' Annulation de la demande de navigation.
            e.Cancel = True

        Else
            ' Desabonnement aux Event internes par precaution
            navigation = Nothing

        End If
    End Sub

    ''' <summary>
    ''' NavigationService is only available once the page sits in a navigation host, so it is
    ''' captured on Loaded rather than in the constructor.
    ''' </summary>
    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Recuperation du navigation Service
        navigation = NavigationService

    End Sub

End Class
