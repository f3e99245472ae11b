Imports System.Windows.Controls.Primitives

Public Class EvremexCopierDepuis


	Private WithEvents _viewModel As ChoixCDCViewModel

	Public Event Valider()
	Public Event Fermer()

	Public Sub New()

		' Cet appel est requis par le concepteur.
		InitializeComponent()

		' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
		ucBandeauButtons.InitValiderFermer()
		' After InitializeComponent, so named controls exist when translated.
		GestionApplication.TraduireForm(Me)
	End Sub

	''' <summary>
	''' Changement du datacontext
	''' => Changement de référence
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub ChoixCriteresEleveurDataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		' DataContext must be a ChoixCDCViewModel or Nothing; any other type makes this conversion
		' throw.
		_viewModel = Me.DataContext
	End Sub

	Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
		' Needs DataContext set beforehand, else _viewModel is Nothing here.
		_viewModel.FermerClick()
	End Sub

	Private Sub ucBandeauButtons_BtnValiderClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
		_viewModel.ValiderClick()
	End Sub
End Class
