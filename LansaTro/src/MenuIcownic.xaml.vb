' Code-behind for a WPF menu control that turns clicks into events for its host. The constructor
' binds the control to a view object from MenuIcownicView.Instance and shows or collapses the menu
' based on an application flag. Each button and its text label share one mouse-down handler. That
' handler first updates the view's active section, then raises the matching event. Hovering sets
' an application-wide hand cursor, and leaving clears it.
Imports System.Windows.Input

Public Class MenuIcownic


    Public Event BtnEleveurClick()
    Public Event BtnProduitClick()
    Public Event BtnRationVideClick()
    Public Event BtnEvremexClick()
    Public Event SousMenuSelectionChanged()

    Private _view As MenuIcownicView = MenuIcownicView.Instance

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.DataContext = _view


        ' When the flag is false the menu is collapsed, so it takes no layout space.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.Visibility = Windows.Visibility.Visible
        Else
            Me.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Sub BtnEleveueMouseDown(sender As System.Object, e As MouseButtonEventArgs) Handles btnEleveur.MouseDown, txtEleveur.MouseDown
        ' The view is updated before the event is raised, so handlers already see the new active
        ' section.
        _view.ActiverEleveur()
        RaiseEvent BtnEleveurClick()
    End Sub

    Private Sub BtnProduitMouseDown(sender As System.Object, e As MouseButtonEventArgs) Handles btnProduit.MouseDown, txtProduit.MouseDown
        _view.ActiverProduit()
        RaiseEvent BtnProduitClick()
    End Sub

    Private Sub BtnRationMouseDown(sender As System.Object, e As MouseButtonEventArgs) Handles btnRation.MouseDown, txtRation.MouseDown
        _view.ActiverRation()
        RaiseEvent BtnRationVideClick()
    End Sub

    Private Sub BtnCristalRationMouseDown(sender As System.Object, e As MouseButtonEventArgs) Handles btnCristalRation.MouseDown, txtCristalRation.MouseDown
        _view.ActiverEvremex()
        RaiseEvent BtnEvremexClick()
    End Sub

    Public Sub ActiverMainMenu()
        _view.ActiverMainMenu()
    End Sub

    Private Sub lvSousMenu_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvSousMenu.SelectionChanged
        RaiseEvent SousMenuSelectionChanged()
    End Sub

    Private Sub btnEleveur_MouseEnter(sender As System.Object, e As MouseEventArgs) Handles btnEleveur.MouseEnter, txtEleveur.MouseEnter, btnRation.MouseEnter, txtRation.MouseEnter, btnProduit.MouseEnter, txtProduit.MouseEnter, lvSousMenu.MouseEnter
        ' OverrideCursor applies to the whole application, which is why the paired MouseLeave
        ' handler must reset it.
        Mouse.OverrideCursor = Cursors.Hand
    End Sub

    Private Sub btnEleveur_MouseLeave(sender As System.Object, e As MouseEventArgs) Handles btnEleveur.MouseLeave, txtEleveur.MouseLeave, btnRation.MouseLeave, txtRation.MouseLeave, btnProduit.MouseLeave, txtProduit.MouseLeave, lvSousMenu.MouseLeave
        ' Nothing removes the override, so each element goes back to its own cursor.
        Mouse.OverrideCursor = Nothing
    End Sub

End Class
