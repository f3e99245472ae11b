' Hosts a calculation page whose grid columns and banner buttons follow the state of a
' CDCCalculViewModel taken from the DataContext. Column visibility and the visible buttons are
' recomputed when the DataContext changes and after a calculation, a deletion or a close. Closing
' goes through the view model's Fermer, either from the close button or from an outgoing
' navigation. The view model's close event then either closes the window of a pageBilan caller or
' navigates to an empty page.
Imports System.Windows
Imports System.Windows.Navigation
Imports System.Windows.Controls
Partial Public Class CDC_calcul
    Inherits Page

#Region "Déclaration constantes"

#End Region

#Region "Déclaration variables"

    ''' <summary>
    ''' Assigned only in FormDataContextChanged, so it is Nothing until a DataContext is set.
    ''' </summary>
    Private WithEvents _viewModel As CDCCalculViewModel
    ''' <summary>
    ''' Captured on Loaded so outgoing navigation can be intercepted; setting it to Nothing detaches
    ''' NavigationServiceNavigating after a successful close.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    Public pageBilan As CrystalSystemIcownic

    ''' <summary>
    ''' True only while NavigationServiceNavigating runs, so a ViewModelClose raised by Fermer
    ''' during that handler neither navigates nor closes the window.
    ''' </summary>
    Private _navigationCalled As Boolean = False

#End Region

#Region "Constructeurs"

#End Region

#Region "Accesseurs"

#End Region

#Region "Méthodes"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Traduction des labels de la fiche
        TraduireForm(Me)

        ucBandeauButtons.InitFermer()

        ' _viewModel is still Nothing here, so this only shows the calculate button; the real
        ' state is applied on DataContextChanged.
        MettreAJourAffichageBoutons()

        ' Ajoutez  une initialisation quelconque après l'appel InitializeComponent().

    End Sub
    Private Sub PageLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        EcritFunctionName([Reflection].MethodBase.GetCurrentMethod)

        navigation = NavigationService
    End Sub

    Private Sub FormDataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        ' DirectCast throws InvalidCastException if the DataContext is of any other type.
        _viewModel = DirectCast(Me.DataContext, CDCCalculViewModel)

        ' Affichage des colonnes (ResultatCumule ou 
        MettreAJourGridEntetes()

        MettreAJourAffichageBoutons()
    End Sub

    Private Sub MettreAJourGridEntetes()
        EcritFunctionName([Reflection].MethodBase.GetCurrentMethod)

        ' Affichage des colonnes (ResultatCumule ou 
        colMaxi.Header = _viewModel.HeaderMaxi
        colMini.Header = _viewModel.HeaderMini

        ' Exactly one of the unit and percentage columns is visible; HorsRation selects the
        ' percentage column.
        If Not _viewModel.HorsRation Then

            colUnite.Visibility = Visibility.Visible

            colPourcentage.Visibility = Visibility.Collapsed

        Else

            colUnite.Visibility = Visibility.Collapsed

            colPourcentage.Visibility = Visibility.Visible

        End If


        ' Everything is hidden first, then at most one result column is shown: none before a
        ' calculation, colResultat when HorsRation, colResultatCumule otherwise. colOk stays
        ' hidden in every case.
        colResultatCumule.Visibility = Visibility.Collapsed
        colResultat.Visibility = Visibility.Collapsed
        colOk.Visibility = Visibility.Collapsed
        If _viewModel.CalculEffectuee Then

            If _viewModel.HorsRation Then

                colResultat.Visibility = Visibility.Visible

            Else

                colResultatCumule.Visibility = Visibility.Visible

            End If

        End If

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        _viewModel.ValiderChoixCDC()
        ucBandeauButtons.btnCalculer.IsActiv = True
    End Sub

    Private Function Fermer() As Boolean

        EcritFunctionName([Reflection].MethodBase.GetCurrentMethod)
        If _viewModel.Fermer Then
            ' When the view model stays open, headers are recomputed, save is hidden and calculate
            ' is shown but inactive until btnOK_Click reactivates it.
            If Not _viewModel.FormClosed Then

                MettreAJourGridEntetes()

                ucBandeauButtons.CacherBtnEnregistrer()
                ucBandeauButtons.AfficherBtnCalculer()

                ucBandeauButtons.btnCalculer.IsActiv = False

            End If

            Return True

        Else

            Return False

    End If

    End Function

    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Fermer()
    End Sub

    Private Sub ucBandeauButtons_BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        EcritFunctionName([Reflection].MethodBase.GetCurrentMethod)
        Try
            ' Failures are only logged, and the buttons are not refreshed afterwards.
            _viewModel.Enregistrer()
        Catch ex As Exception
            Logger.ErrorMessage(ex, [Reflection].MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ucBandeauButtons_BtnCalculerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnCalculerClick

        EcritFunctionName([Reflection].MethodBase.GetCurrentMethod)
        ' VB And and Or do not short-circuit, so Valider runs even when the user has neither
        ' right; the display refreshes only when both conditions hold.
        If _viewModel.Valider() And (EST_RESPONSABLE_REGION Or ADMINISTRATEUR) Then


            MettreAJourGridEntetes()
            MettreAJourAffichageBoutons()

        End If

    End Sub
    Private Sub MettreAJourAffichageBoutons()
        If Not IsNothing(_viewModel) Then
            ' A saved optimisation offers only deletion; otherwise a finished calculation offers
            ' save, and an unfinished one offers calculate and hides delete.
            If _viewModel.OptimisationSauvegarde Then

                ucBandeauButtons.CacherBtnCalculer()

                ucBandeauButtons.CacherBtnEnregistrer()


                ucBandeauButtons.AfficherBtnSupprimer()

            Else

                If _viewModel.CalculEffectuee Then

                    ucBandeauButtons.AfficherBtnEnregistrer()


                    ucBandeauButtons.CacherBtnCalculer()

                Else

                    ucBandeauButtons.AfficherBtnCalculer()

                    ucBandeauButtons.CacherBtnSupprimer()

                End If


            End If
        Else

            ucBandeauButtons.AfficherBtnCalculer()

        End If


    End Sub

    Private Sub ucBandeauButtons_BtnSupprimerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        If MsgBox(Traduire("Voulez-vous supprimer l'optimisation ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then

            Try
                _viewModel.SupprimerOptimisation()
            Catch ex As Exception
                Logger.ErrorMessage(ex, [Reflection].MethodBase.GetCurrentMethod)
            End Try

            ' Runs after a confirmed deletion even if SupprimerOptimisation threw, since that
            ' exception is logged and swallowed.
            MettreAJourAffichageBoutons()

        End If
    End Sub


    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        EcritFunctionName([Reflection].MethodBase.GetCurrentMethod)


        If Not _navigationCalled Then

            If Not IsNothing(Me.pageBilan) Then

                Me.pageBilan.RafraichitBoutons()

                ' The page must be the direct content of a Window for this cast to succeed.
                Dim parentPageWindow As Window = Me.Parent
                parentPageWindow.Close()

            Else

                NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)

            End If

        End If

    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating

        EcritFunctionName([Reflection].MethodBase.GetCurrentMethod)

        _navigationCalled = True

        If _viewModel.FormClosed Then

            navigation = Nothing

        Else

            ' If Fermer refuses, the navigation is cancelled and the handler stays attached for
            ' the next attempt.
            If Not Fermer() Then

                e.Cancel = True

            Else

                navigation = Nothing

            End If

        End If

        ' Reset after every branch so later ViewModelClose events act normally.
        _navigationCalled = False

    End Sub

#End Region

End Class
