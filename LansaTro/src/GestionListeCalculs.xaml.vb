' Code-behind for a screen with two data grids, dgCalcul and dgCalculChoisi, whose bindings
' resolve against one SuppressionCalcuElementlView that also does the list work. Callers pick the
' screen's mode by calling one of the Set methods, which asks the view to initialise the matching
' tab. The buttons and row double-clicks pass the selected Calcul items to the view, which moves
' them between the lists. Selecting in one grid clears the other grid's chosen item in the view.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class GestionListeCalculs


    ''' <summary>
    ''' Created once per control and returned by GetView, so callers and the bindings share one
    ''' instance.
    ''' </summary>
    Private _view As New SuppressionCalcuElementlView

    Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        Me.DataContext = _view
    End Sub

    ''' <summary>
    ''' Each Set method only forwards to the matching Init method on the shared view.
    ''' </summary>
    Friend Sub SetCalculsAArchiver()
        _view.InitOngletArchivage()
    End Sub


    Friend Sub SetCalculsASupprimer()
        _view.InitOngletSuppression()
    End Sub


    Friend Sub SetCalculsASupprimerDefenitivement()
        _view.InitOngletSuppressionDefinitivement()
    End Sub

    Friend Sub SetCalculsARecuperer()
        _view.InitOngletRecuperation()
    End Sub

    Private Sub DgCalculSelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgCalcul.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Clears RationBasChoisi only when RationChoisi holds an item.
        If Not IsNothing(_view.RationChoisi) Then
            _view.RationBasChoisi = Nothing
        End If
    End Sub

    Friend Function GetView() As SuppressionCalcuElementlView
        Return _view
    End Function


    Private Sub DgCalculChoisiSelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgCalculChoisi.SelectionChanged
        If Not IsNothing(_view.RationBasChoisi) Then
            _view.RationChoisi = Nothing
        End If
    End Sub

    Private Sub DgCalculChoisiMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgCalculChoisi.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' A double-click on a row's own area gives a source whose visual parent is a
        ' ContentPresenter, which is how a row is told apart from a cell.
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)
        ' Si on a cliqué sur une ligne de la datagrid (et pas sur une cellule)
        If TypeOf parent Is ContentPresenter Then
            ' Reuses the up button's handler, so a double-click and a click move the same
            ' selection.
            BtnUpClick(sender, New RoutedEventArgs)
        End If
    End Sub

    Private Sub DgCalculMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgCalcul.MouseDoubleClick
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)
        ' Si on a cliqué sur une ligne de la datagrid (et pas sur une cellule)
        If TypeOf parent Is ContentPresenter Then
            BtnDownClick(sender, New RoutedEventArgs)
        End If
    End Sub


    Private Sub BtnDownClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDown.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' SelectedItems is an untyped list, so it is copied into a typed list before the view
        ' changes anything; an empty selection gives an empty list.
        _view.DescendreElements(dgCalcul.SelectedItems.Cast(Of Object).ToList.Cast(Of Calcul).ToList())

    End Sub

    Private Sub BtnUpClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnUp.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        _view.AugmenterElements(dgCalculChoisi.SelectedItems.Cast(Of Object).ToList.Cast(Of Calcul).ToList())
    End Sub

End Class
