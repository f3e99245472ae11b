Imports System.Data.SqlServerCe
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation

Partial Public Class Param_Nutriment : Inherits Page

#Region "Déclarations"

    ''' <summary>
    ''' Nothing when the page is reached by navigation. Set by the Init overloads when another
    ''' screen hosts the page in a window. Its members are resolved at run time, so the parent must
    ''' expose the Initialisation method or AjouteNutriment.
    ''' </summary>
    Dim ParentPage As Object

    Private WithEvents navigation As NavigationService

    ''' <summary>
    ''' Indique que l'initialisation est en cours. Permet de ne pas déclencher d'événements
    ''' </summary>
    ''' <remarks></remarks>
    Dim Initialisation As Boolean = True
    Dim libraListeNutriments As Boolean = False

    Dim view As NutrimentView = New NutrimentView

#End Region

#Region "Constructeurs"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' transaltes form
        Call TraduireForm(Me)
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub
    Public Sub New(location As Declarations.Location)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' transaltes form
        Call TraduireForm(Me)
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

        ucBandeauButtons.InitParametrageNutriments(location)
        ' The view needs the location before it becomes the DataContext and loads the list.
        view.SetLocation(location)

        ' identifie la vue à la page XAML
        Me.DataContext = view

        Initialisation = True

        ' Affiche la liste
        AfficherListeNutriments()

        ' met à jour l'affichage des boutons d'action
        MiseAJourAffichageBoutonAction()

    End Sub
#End Region

#Region "Méthodes Publiques"
    ''' <summary>
    ''' Init utilisée par ajouterNutrimentPoduit
    ''' </summary>
    ''' <param name="page"></param>
    ''' <remarks></remarks>
    Public Sub Init(ByVal page As Param_Produit)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ParentPage = page
        ' A page opened from Param_Produit goes straight into add mode.
        BtnAjouterClick(ucBandeauButtons, New RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Init utilisée par ajouterNutrimentPoduit
    ''' </summary>
    ''' <param name="page"></param>
    ''' <remarks></remarks>
    Public Sub Init(page As FormulesLIBRA)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ParentPage = page
        ' Puts the page in list mode for FormulesLIBRA, so closing an edited nutrient returns to
        ' the list rather than closing the window.
        libraListeNutriments = True

    End Sub

    Public Sub Init(page As FormulesLIBRA, nutriment As Nutriment)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ParentPage = page
        ' BtnModifierClick opens lvNutriment.SelectedItem, so the nutrient must be selected first.
        lvNutriment.SelectedItem = nutriment
        Call BtnModifierClick(ucBandeauButtons, New RoutedEventArgs)
        ' BtnModifierClick has just lowered the flag. It is raised again and stays raised until
        ' Loaded.
        Initialisation = True
        ' Closing the edit form from this entry closes the window instead of returning to the
        ' list.
        libraListeNutriments = False

    End Sub

    Public Sub Init(page As TransfertProduits2015, nutriment As Nutriment)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ParentPage = page
        ' BtnModifierClick opens lvNutriment.SelectedItem, so the nutrient must be selected first.
        lvNutriment.SelectedItem = nutriment
        Call BtnModifierClick(ucBandeauButtons, New RoutedEventArgs)
        Initialisation = True

    End Sub

    ''' <summary>
    ''' Affiche la liste des tous les nutriments
    ''' </summary>
    ''' <remarks></remarks>
    Sub AfficherListeNutriments()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' affiche la page
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)

        ' met à jour l'affichage des boutons d'action
        MiseAJourAffichageBoutonAction()

        view.AfficherListeNutriments()

    End Sub

    ''' <summary>
    ''' Affiche la page en mode consultation
    ''' </summary>
    ''' <remarks></remarks>
    Sub AfficherNutriment(ByVal nutriment As Nutriment)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        view.OuvrirNutriment(nutriment)

        ' met à jour l'affichage des boutons action
        MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Affiche la page en mode ajout fiche
    ''' </summary>
    ''' <remarks></remarks>
    Sub AjouterNutriment()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        view.AjouterNutriment()

        ' met en place le focus
        txtNom.Focus()

        ' met à jour l'affichage des boutons action
        MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Enregistre les modifications apportées
    ''' </summary>
    ''' <remarks></remarks>
    Private Function EnregistrerModifications() As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' On failure the Save button stays visible and the caller keeps the form open.
        If view.EnregistrerElement Then
            ucBandeauButtons.CacherBtnEnregistrer()
        Else
            Return False
        End If

        Return True

    End Function

#End Region

#Region "Evènements Liste de nutriments"

    Private Sub LvNutrimentSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvNutriment.SelectionChanged

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        MiseAJourAffichageBoutonAction()

    End Sub

#End Region

#Region " Boutons de la fiche produit "

    ''' <summary>
    ''' Click sur le bouton Enregistrer en mode AJOUT ou MODIFICATION
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' enregistre
        If EnregistrerModifications() Then
            ' After a successful save, the close logic leaves the form. With a parent page it also
            ' closes the window.
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Click sur le bouton Afficher Fiche
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnAfficherFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Initialisation = True
        AfficherNutriment(lvNutriment.SelectedItem)
        Initialisation = False

    End Sub

    ''' <summary>
    ''' Click sur le bouton Quitter
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Function BtnFermerClick(sender As System.Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case view.EcranEnCours

            Case Declarations.EtatEcran.CONSULTATION_FICHE

                ' affiche la liste
                AfficherListeNutriments()

                Initialisation = True

                Return True

            Case Declarations.EtatEcran.CONSULTATION_LISTE

                ' si on a zappe l'ajout du nutriment
                If IsNothing(ParentPage) Then

                    ' Only the real Fermer button navigates to the blank page. When the Navigating
                    ' handler passes Me as the sender, this returns True so the pending navigation
                    ' goes on to its own target.
                    If sender.Equals(ucBandeauButtons.btnFermer) Then
                        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                    Else
                        Return True
                    End If

                Else

                    ' Late-bound call on the parent. The cast below assumes this page is the
                    ' direct Content of a Window.
                    ParentPage.Initialisation()

                    ' ferme la fenetre window
                    Dim window As Window = Me.Parent
                    window.Close()

                    Return True

                End If


            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT

                Dim mess As MessageBoxResult

                If ModificationApportee() Then

                    ' Vérifie si l'utilisateur veut enregistrer avant de fermer

                    mess = MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)

                    If mess = Windows.MessageBoxResult.Yes Then
                        ' enregistre
                        If Not EnregistrerModifications() Then
                            ' ne ferme pas la fenetre car l'enregistrement a échoué
                            Return False
                        End If
                    ElseIf mess = MessageBoxResult.Cancel Then
                        ' ne ferme pas la fenetre 
                        Return False
                    Else
                        ' No discards the changes. A hosted page closes its window, and a
                        ' navigated page goes back to the list state.
                        If Not IsNothing(ParentPage) Then
                            Dim window As Window = Me.Parent
                            window.Close()
                            Return True
                        Else
                            ' reaffiche le mode fiche avant modif
                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                            Initialisation = True

                            Return True
                        End If
                    End If

                End If


                ' Or evaluates both sides. The list mode opened by Init(FormulesLIBRA) returns to
                ' the list instead of closing the window. This point is reached after a successful
                ' save or when nothing was changed.
                If IsNothing(ParentPage) Or libraListeNutriments Then

                    ' affiche la liste
                    AfficherListeNutriments()

                    Initialisation = True

                    Return True

                Else
                    If TypeOf (ParentPage) Is FormulesLIBRA Then
                        ParentPage.Initialisation()
                        Dim window As Window = Me.Parent
                        window.Close()
                        Return True
                    Else

                        ' si c'est un nouveau nutriment
                        If Not IsNothing(view.NutrimentX.NomTraduction) Then
                            ' ajoute le nutriment dans la liste
                            ParentPage.AjouteNutriment(view.NutrimentX)

                            Dim window As Window = Me.Parent
                            window.Close()


                        Else

                            ' ferme la fenetre window
                            Dim window As Window = Me.Parent
                            window.Close()
                        End If

                        Return True

                    End If
                End If

        End Select

        ' Any other screen state lets the close or navigation proceed.
        Return True

    End Function

    ''' <summary>
    ''' Click sur le bouton Supprimer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim msg As String
        Dim res As MsgBoxResult

        If lvNutriment.SelectedItems.Count = 1 Then

            msg = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & _
                DirectCast(lvNutriment.SelectedItem, Nutriment).NomTraduction

        Else

            msg = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf

            ' The names are appended to the header one per line. For example, selecting A and B
            ' gives the header, a blank line, then "A", then "B". With nothing selected, only the
            ' header is shown.
            msg = lvNutriment.SelectedItems.Cast(Of Nutriment)().Aggregate(msg, Function(current, item) current & item.NomTraduction & vbCrLf)

        End If

        res = MsgBox(msg, MsgBoxStyle.YesNo, Nothing)

        If res = MsgBoxResult.Yes Then

            ' ToList snapshots the selection before SupprimerElement and the list reload, which
            ' may change SelectedItems. With nothing selected, an empty list is passed.
            Dim listeNutriments As List(Of Nutriment) = lvNutriment.SelectedItems.Cast(Of Nutriment)().ToList

            ' supprime le nutriment
            view.SupprimerElement(listeNutriments)

            ' réaffiche la liste
            AfficherListeNutriments()

        Else
            Return
        End If

    End Sub

    ''' <summary>
    ''' Click sur le bouton Modifier
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Initialisation = True
        AfficherNutriment(lvNutriment.SelectedItem)
        Initialisation = False

    End Sub

    ''' <summary>
    ''' Click sur le bouton Ajouter
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnAjouterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Initialisation = True

        ' affiche la page en mode ajout
        AjouterNutriment()

        Initialisation = False

    End Sub

    ''' <summary>
    ''' Vérifie si le nom du nutriment est saisi lorsqu'on quitte le champs zone de texte
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TxtChampsTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtNomCourt.TextChanged, _
                                                                                                               txtCodeFormulation.TextChanged, txtCoeffFormulation.TextChanged, _
                                                                                                               txtCodeLabo.TextChanged, txtCoeffLabo.TextChanged, _
                                                                                                               txtOrdreAffiche.TextChanged, txtCoefficient.TextChanged

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        VerifierModifications()

    End Sub

    Private Sub CboUniteSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboUnite.SelectionChanged, cboNutrimentOrganique.SelectionChanged

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        VerifierModifications()

    End Sub

    Private Sub ChkBoxClick(sender As System.Object, e As RoutedEventArgs) Handles chkMelanges.Click, chkImpose.Click, _
                                                                                   chkCristalSystem.Click, _
                                                                                   chkEtiquettes.Click, chkAffiche.Click, chkDesactif.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        VerifierModifications()

    End Sub

    Private Sub ChkObsoleteClick(sender As System.Object, e As RoutedEventArgs) Handles chkObsolete.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        AfficherListeNutriments()

    End Sub

    ''' <summary>
    ''' Vérif si une modif vient d'être apporté afin d'afficher le bouton enregistrer
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ModificationApportee() As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Return view.ModificationApportee

    End Function

    Sub VerifierModifications()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ' cache le bouton enregistrer
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    Private Sub MiseAJourAffichageBoutonAction()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Button state is always computed for MONDIAL, whatever location was passed to the
        ' constructor.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(view.EcranEnCours, lvNutriment.SelectedIndex, Declarations.Location.MONDIAL)

    End Sub

    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        view.AfficherEcran(newEcran)

        MiseAJourAffichageBoutonAction()

    End Sub

#End Region

#Region "Evènements Liste catégories Produit"

    Private Sub ChkCategoriesClick(sender As System.Object, e As RoutedEventArgs)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ListeCategoriesClick(sender)

    End Sub

    Private Sub ListeCategoriesClick(Optional sender As Object = Nothing)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim cat As Integer

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim items As IEnumerable = lvCategories.ItemsSource

        ' Nothing to do until categories are bound.
        If IsNothing(items) Then
            Exit Sub
        End If

        ' Category changes are ignored while the form is read-only.
        If view.EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
            Exit Sub
        End If

        If IsNothing(sender) Then
            ' A call with no sender comes from the Space key, so the selected item's state is
            ' toggled here. A checkbox click reaches this with the checkbox as sender, and its
            ' state is not toggled here.
            cat = lvCategories.SelectedItem.Code_categorie
            lvCategories.SelectedItem.Etat.EstSelectionne = Not lvCategories.SelectedItem.Etat.EstSelectionne
        Else
            cat = sender.DataContext.Code_categorie
        End If

        ' gestion de la validite de l'enregistrement
        VerifierModifications()

    End Sub

    Private Sub ChkDosageOrganiqueClick(sender As System.Object, e As RoutedEventArgs) Handles chkDosageOrganique.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        VerifierModifications()
    End Sub

#End Region

#Region "Gestion de la liste de nutriments"

    Private Sub LvNutrimentMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvNutriment.MouseDoubleClick

        Dim parentObject As DependencyObject

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If IsNothing(lvNutriment.SelectedItem) Then
            Exit Sub
        End If

        ' Vérifier si le clic de la souris a été réalisée sur une cellule de données
        parentObject = VisualTreeHelper.GetParent(e.OriginalSource)
        ' Only clicks whose original source sits directly in a ContentPresenter open the nutrient.
        ' Clicks on headers or empty space do nothing.
        If TypeOf parentObject Is ContentPresenter Then

            ' ouvre la fiche en mode modification

            If ADMINISTRATEUR Then
                Call BtnModifierClick(sender, New RoutedEventArgs)
            Else
                Call BtnAfficherFicheClick(sender, New RoutedEventArgs)
            End If

        End If

    End Sub

    Private Sub BtnAjouterUniteClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAjouterUnite.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The same pageUnite instance is reused for every opening and is re-initialised each time.
        ' ShowDialog blocks until the window closes.
        pageUnite.Init(Me)

        Dim w As New WindowVide
        w.Owner = MyMainWindow
        w.Content = pageUnite
        w.ShowDialog()
        w.Content = Nothing

    End Sub

    Private Sub LvCategoriesKeyUp(sender As System.Object, e As KeyEventArgs) Handles lvCategories.KeyUp

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' And binds tighter than AndAlso, so Etat is read only after the Space key and a non-null
        ' selection have both been checked. Inactive categories ignore the Space key.
        If e.Key = Key.Space And Not IsNothing(lvCategories.SelectedItem) AndAlso lvCategories.SelectedItem.Etat.EstActive Then ListeCategoriesClick()

    End Sub

    ''' <summary>
    ''' Runs the same close logic as the Fermer button before any navigation leaves the page. If it
    ''' returns False (the user chose Cancel or the save failed), the navigation is cancelled.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' déclench le bouton fermer 
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            ' Clearing the WithEvents field detaches this handler, so the close logic does not run
            ' a second time for the navigation it has just allowed.
            navigation = Nothing
        End If

    End Sub

    Private WithEvents pageUnite As Param_Unite_Mesure = New Param_Unite_Mesure

    Private Sub ParamAtelierLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Assigning the WithEvents field is what attaches NavigationServiceNavigating.
        ' Initialisation only goes back to False here, so the Init overloads that set it to True
        ' keep it raised until the page is loaded.
        navigation = NavigationService

        Initialisation = False

    End Sub

#End Region

#Region "Métthoes générales"

    Private Sub PageUniteListeUnitesChanged() Handles pageUnite.ListeUnitesChanged

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Fired when a unit is added, so the unit lists pick up the new unit.
        view.RafraichitListes()

    End Sub

#End Region

End Class
