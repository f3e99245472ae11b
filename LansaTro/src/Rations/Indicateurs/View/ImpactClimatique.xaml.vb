' Shows the climate impact (CO2) indicator as a help-style element bound to a CO2ViewModel. The
' constructor translates the form once its components exist. Each DataContext change refreshes the
' cached view model. Hovering sets the help cursor, and a right-click asks the view model to show
' its supports.
Imports LansaTro.Rations.Indicateurs.ViewModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Deployment.Application

Namespace Rations.Indicateurs.View

    Partial Public Class ImpactClimatique

#Region "Propriétés"
        Private _viewModel As CO2ViewModel
#End Region


#Region "Méthodes"

        Public Sub New()
            InitializeComponent()
            GestionTraduction.TraduireForm(Me)
        End Sub

#End Region

#Region "Events"

        Private Sub FormDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' DataContext is an Object, so this relies on implicit conversion: a value of another
            ' type fails the cast, and Nothing leaves the field empty.
            _viewModel = Me.DataContext
        End Sub

        Private Sub ImpactClimatique_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
            Mouse.OverrideCursor = Cursors.Help
        End Sub

        Private Sub ImpactClimatique_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
            Mouse.OverrideCursor = Nothing
        End Sub

        Private Sub ImpactClimatique_MouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseRightButtonUp
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ' The guard skips the click when no view model has been bound yet.
            If Not IsNothing(_viewModel) Then
                _viewModel.AfficherAppuis()
            End If
        End Sub

#End Region

    End Class


End Namespace
