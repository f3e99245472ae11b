Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Navigation

Namespace ExtractionMelangeVue

    Partial Public Class ExtractionMelangeView
        Inherits System.Windows.Controls.Page

#Region "Attributes"
        'Pour gestion de DataContextChanged et INavigatedEvent
        Private WithEvents _viewModel As ExtractionMelangeVM
        Private WithEvents navigation As System.Windows.Navigation.NavigationService
        Private _navigationCalled As Boolean = False
#End Region

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            GestionTraduction.TraduireForm(Me)
            ucBandeauButtons.InitValiderFermer()
            ucBandeauButtons.AfficherBtnImprimer()
        End Sub

#Region "Events"

        ''' <summary>
        ''' NavigationService is taken here because it can be Nothing before the page is loaded.
        ''' </summary>
        Private Sub PageLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            'Pour gestion de l'évènement NavigatedEvent
            navigation = Me.NavigationService
        End Sub

        ''' <summary>
        ''' Pour récupération de l'objet DataContext 
        ''' qui sera modifié au niveau de la ViewModel
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub FormDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' The validate and print handlers use this field, so the DataContext must be an
            ' ExtractionMelangeVM before they run.
            _viewModel = CType(Me.DataContext, ExtractionMelangeVM)
        End Sub

        ''' <summary>
        ''' Empêche la saisie directe dans la checkbox
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub DgCompositionBeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs) Handles dgComposition.BeginningEdit
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' Only the checkbox column is blocked; the other columns still open for editing.
            If FunctionsApplication.IsEquals(e.Column, chkColumn) Then
                e.Cancel = True
            End If
        End Sub

        Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' The page must be the direct content of a Window, otherwise this cast throws.
            CType(Parent, Window).Close()
        End Sub

        Private Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            _viewModel.ValiderProduit()
        End Sub

        ''' <summary>
        ''' Pour une sélection dans le datagrid, mettre sur l'objet un champ non mappé 'EstSelectionne'= True
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub DgAnalyseSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgAnalyse.SelectionChanged
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' Clearing every flag first keeps at most one item marked; every item must be a
            ' NutrimentCalcul or the loop cast throws.
            For Each o As NutrimentCalcul In dgAnalyse.ItemsSource
                o.Etat.EstSelectionne = False
            Next
            ' SelectedItem is Nothing when the selection is cleared, and then no item stays
            ' marked.
            If Not IsNothing(dgAnalyse.SelectedItem) Then
                CType(dgAnalyse.SelectedItem, NutrimentCalcul).Etat.EstSelectionne = True
            End If
        End Sub

        ''' <summary>
        ''' Imprimer la composition du produit mélange
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ucBandeauButtons_BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            _viewModel.ImprimerProduitMelange()
        End Sub

#End Region

    End Class
End Namespace
