' Turns mouse-down presses on the home banner's controls into parameterless events for a parent
' view, one event per control, so the banner itself does no navigation or other work.
Imports System.Windows

Public Class BandeauAccueil
    Public Event BtnEleveurClick()
    Public Event BtnProduitClick()
    Public Event BtnRationClick()
    Public Event BtnRoadBookClick()
    Public Event BtnEpuisetteClick()
    Public Event BtnEvremexClick()
    Public Event BtnExitClick()

    Public Sub New()

        InitializeComponent()
        ' Translation follows InitializeComponent so that the named controls it may touch already
        ' exist.
        GestionApplication.TraduireForm(Me)

    End Sub

    Private Sub BtnEleveueMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnEleveur.MouseDown
        ' Fires when any mouse button is pressed, not on release, and passes neither sender nor
        ' arguments, so subscribers cannot tell which button was used.
        RaiseEvent BtnEleveurClick()
    End Sub

    Private Sub BtnProduitMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnProduit.MouseDown
        RaiseEvent BtnProduitClick()
    End Sub

    Private Sub BtnRationMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnRation.MouseDown
        RaiseEvent BtnRationClick()
    End Sub

    Private Sub BtnRoadBookMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnRoadBook.MouseDown
        RaiseEvent BtnRoadBookClick()
    End Sub

    Private Sub BtnEpuisetteMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnEpuisette.MouseDown
        RaiseEvent BtnEpuisetteClick()
    End Sub

    ''' <summary>
    ''' The CristalRation image raises BtnEvremexClick; subscribe to that event name.
    ''' </summary>
    Private Sub BtnCristalRationMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnCristalRation.MouseDown
        RaiseEvent BtnEvremexClick()
    End Sub

    Private Sub BtnQuitterMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnQuitter.MouseDown
        ' Only raises the event; closing or exiting is left to subscribers.
        RaiseEvent BtnExitClick()
    End Sub

End Class
