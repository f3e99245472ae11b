Imports System.Windows.Controls
Imports System.Data.SqlServerCe
Imports System.Windows
Imports LansaTro.Declarations
Imports LansaTro.ModuleVIC.View.CtrlVIC

Namespace Evremex

	Public Class Param_mix

		Dim WithEvents _viewModel As New MixRegionalViewModel

		Private WithEvents navigation As System.Windows.Navigation.NavigationService          ' NavigationService de la page
		Private _navigationCalled As Boolean = False ' indique qu'on a appellé l'interface avec le service de navigation


#Region "Constructeur"

		Public Sub New()
			InitializeComponent()
			GestionTraduction.TraduireForm(Me)
			DataContext = _viewModel

			ucBandeauButtons.InitParametrage()

			MiseAJourAffichageBoutonAction()
		End Sub

#End Region

		''' <summary>
		''' Met à jour les boutons de l'interface
		''' </summary>
		Private Sub MiseAJourAffichageBoutonAction()
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			' SelectedIndex is -1 when no row is selected.
			ucBandeauButtons.MiseAJourAffichageBoutonAction(_viewModel.EcranEnCours, lvConditionnement.SelectedIndex, EnumsApplication.Location.MONDIAL)

			' Every button refresh also re-evaluates the save button, so each action handler keeps
			' it in sync with unsaved changes.
			ValiderModifications()
		End Sub

#Region "Gestion des Boutons de la page"


		Private Sub ucBandeauButtons_BtnAjouterProduitClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			'instancie un nouveau produit
			_viewModel.Ajouter()

			'positionne le focus sur la première zone
			txtNom.Focus()

			MiseAJourAffichageBoutonAction()
		End Sub


		Private Sub ucBandeauButtons_BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			_viewModel.Modifier()

			'positionne le focus sur la première zone
			txtNom.Focus()

			MiseAJourAffichageBoutonAction()
		End Sub


		Private Sub ucBandeauButtons_BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			_viewModel.Supprimer()

			MiseAJourAffichageBoutonAction()
		End Sub


		''' <summary>
		''' Gestion de la fermeture de l'interface
		''' </summary>
		''' <returns> indique si la fermeture de la page est valide </returns>
		Private Function Fermer(Optional ByVal btnFermer As Boolean = False) As Boolean
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			If _viewModel.Fermer() Then
				' Buttons are refreshed only after a successful close; a refused close leaves the
				' screen unchanged.
				MiseAJourAffichageBoutonAction()
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Permet de fermer l'interface en cliquant sur la croix rouge
		''' </summary>
		Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
			Fermer(btnFermer:=True)
		End Sub

		Private Sub ucBandeauButtons_BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			_viewModel.Enregistrer()
			MiseAJourAffichageBoutonAction()
		End Sub

		Private Sub lvTonnage_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvConditionnement.SelectionChanged
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			MiseAJourAffichageBoutonAction()
		End Sub

		Private Sub _viewModel_ViewModelChanged() Handles _viewModel.ViewModelChanged
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			'validation des modifications
			ValiderModifications()
		End Sub

		Private Sub ValiderModifications()
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			'validation des modifications
			If _viewModel.ModificationApportee() = True Then
				ucBandeauButtons.AfficherBtnEnregistrer()
			Else
				ucBandeauButtons.CacherBtnEnregistrer()
			End If
		End Sub
#End Region

		Private Sub lvTonnage_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvConditionnement.MouseDoubleClick
			'Modifier la ligne sélectionnée
			If Not IsNothing(lvConditionnement.SelectedItem) Then
				' Reusing the Modify handler gives the same focus and button refresh; the guard
				' ignores double-clicks with no selected row.
				ucBandeauButtons_BtnModifierClick(ucBandeauButtons, New RoutedEventArgs())
			End If
		End Sub

		Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			' Only a close raised outside a Navigating event leaves the page here.
			If Not _navigationCalled Then
				NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
			End If
		End Sub

		Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			' While this flag is True, _viewModel_ViewModelClose skips its own Navigate call, so a
			' close raised during this handler cannot start a second navigation.
			_navigationCalled = True
			If _viewModel.FormClosed Then
				' cela permet d'éviter de poser 2 fois la question
				navigation = Nothing
			Else
				If Fermer() = False Then
					' When the view model refuses to close, cancelling keeps the user on the page
					' with the edits intact.
					e.Cancel = True
				Else
					' Clearing the WithEvents field detaches this handler, so later navigations
					' away from this page are no longer intercepted.
					navigation = Nothing
				End If
			End If
			_navigationCalled = False
		End Sub

		''' <summary>
		''' NavigationService is only available once the page is hosted, so it is captured on Loaded
		''' rather than in the constructor.
		''' </summary>
		Private Sub PageLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
			Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
			' récupère le NavigationService qui va permettre de gérer la navigation de la page
			navigation = NavigationService
		End Sub

	End Class

End Namespace
