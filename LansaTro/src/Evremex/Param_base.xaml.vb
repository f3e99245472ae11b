' Param_base is a settings page bound to a BaseRegionalViewModel and driven by the button bar's
' add, modify, delete, save and close events. After each action, MiseAJourAffichageBoutonAction
' refreshes the button bar from the current screen and the list selection, then shows or hides the
' save button according to ModificationApportee. When the user navigates away, the page asks the
' view model to close and cancels the navigation if it refuses. _navigationCalled marks a close
' that is already part of a navigation, so ViewModelClose does not start a second one.
Imports LansaTro.Evremex
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation

Namespace Evremex

Partial Public Class Param_base
    Inherits Page

    ''' <summary>
    ''' WithEvents lets the ViewModelChanged and ViewModelClose handlers below attach to this
    ''' instance.
    ''' </summary>
    Private WithEvents _viewModel As New BaseRegionalViewModel
    ''' <summary>
    ''' Assigned in PageLoaded so the Navigating handler attaches. Setting it back to Nothing once
    ''' leaving is allowed detaches that handler.
    ''' </summary>
    Private WithEvents navigation As NavigationService

    Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionTraduction.TraduireForm(Me)
        DataContext = _viewModel

        ucBandeauButtons.InitParametrage()

        MiseAJourAffichageBoutonAction()
    End Sub
    Private Sub PageLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Indique dans le log que l'on a changé de page
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        navigation = Me.NavigationService
    End Sub


    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' SelectedIndex is -1 when no row is selected, and the button bar decides visibility from
        ' it, the view model's screen and the MONDIAL location.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_viewModel.EcranEnCours, lvConditionnement.SelectedIndex, EnumsApplication.Location.MONDIAL)

        ' Each refresh also recomputes the save button, so it reflects the latest
        ' ModificationApportee.
        ValiderModifications()
    End Sub

    Private Sub ucBandeauButtons_BtnAjouterProduitClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _viewModel.Ajouter()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnModifierClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _viewModel.Modifier()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnSupprimerClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _viewModel.Supprimer()
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Returns True only when the view model accepts closing. The Navigating handler uses False to
    ''' cancel leaving the page.
    ''' </summary>
    Private Function Fermer(Optional btnFermer As Boolean = False) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If _viewModel.Fermer() Then
            MiseAJourAffichageBoutonAction()
            Return True
        End If
        Return False
    End Function

    Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Fermer(True)
    End Sub

    Private Sub ucBandeauButtons_BtnEnregistrerClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _viewModel.Enregistrer()

        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub lvTonnage_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvConditionnement.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub _viewModel_ViewModelChanged() Handles _viewModel.ViewModelChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ValiderModifications()
    End Sub

    Private Sub ValiderModifications()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If _viewModel.ModificationApportee Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub lvTonnage_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvConditionnement.MouseDoubleClick
        ' A double-click with no selected row does nothing. Otherwise it behaves exactly like the
        ' modify button.
        If IsNothing(lvConditionnement.SelectedItem) = False Then
            ucBandeauButtons_BtnModifierClick(ucBandeauButtons, New RoutedEventArgs())
        End If
    End Sub
    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' When the close comes from a navigation already in progress, navigating again to the
        ' empty page would start a nested navigation, so it is skipped.
        If Not _navigationCalled Then
            Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub
    Private _navigationCalled As Boolean = False

    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Set before Fermer so that a ViewModelClose raised during that call sees the flag and
        ' does not navigate.
        _navigationCalled = True
        ' If the form is already closed, leaving is allowed and only the handler is detached.
        If _viewModel.FormClosed Then
            navigation = Nothing
        Else
            If Not Fermer(False) Then
                e.Cancel = True
            Else
                navigation = Nothing
            End If
        End If
        ' The reset means a later close from the close button navigates to the empty page again.
        _navigationCalled = False
    End Sub


End Class
End Namespace
