' A text-entry dialog: the caller fills the prompt, title and default text through ShowMessage,
' shows the window, then reads ReturnValue and UserCancellation once it has closed. Pressing Enter
' or the validate button stores the typed text, clears the cancellation flag and closes. The close
' button leaves ReturnValue as Nothing. Loaded sets the title to NOM_APPLI_AFFICHAGE, so a title
' passed to ShowMessage before the window loads is replaced.
Imports System.Windows
Imports System.Windows.Input

Public Class CaltalinInputBox

    Public ReturnValue As String = Nothing
    ''' <summary>
    ''' Only the validate path sets this to False, so closing the window any other way counts as a
    ''' cancellation.
    ''' </summary>
    Public UserCancellation As Boolean = True

    Sub New()
        InitializeComponent()

        ucBandeauButtons.InitValiderFermer()
    End Sub

    Public Sub ShowMessage(ByVal prompt As String, Optional ByVal myTitle As String = "", Optional ByVal defaultResponse As String = "")
        lblText.Text = prompt
        If Not myTitle = "" Then
            Me.Title = myTitle
        End If
        txtInput.Text = defaultResponse
    End Sub

    Private Sub CaltalinInputBoxKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If Me.Visibility = Windows.Visibility.Visible Then
            ' Enter runs the same handler as the validate button, so both paths give the same
            ' result.
            If e.Key = Key.Enter Then
                BtnValiderClick(ucBandeauButtons.btnValider, New RoutedEventArgs())
            End If
        End If
    End Sub

    Private Sub CaltalinInputBoxLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Title = NOM_APPLI_AFFICHAGE
    End Sub
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        ReturnValue = Nothing
        Me.Close()
    End Sub

    Private Sub BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        ReturnValue = txtInput.Text
        UserCancellation = False
        Me.Close()

    End Sub

End Class

''' <summary>
''' The same input box under the name the technician password entry gives it.
''' </summary>
Public Class SandifeedInputBox
    Inherits CaltalinInputBox
End Class
