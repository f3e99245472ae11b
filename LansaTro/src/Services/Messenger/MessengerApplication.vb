' Shows prompts and questions to the user as message boxes for IMessenger in a WPF application.
' Before each box it saves Mouse.OverrideCursor and forces the arrow cursor, so a busy cursor does
' not cover the dialog. It puts the saved cursor back afterwards. A missing title falls back to
' NOM_APPLI_AFFICHAGE.
Imports System.Windows

Namespace Services.Messenger
    Public Class MessengerApplication
        Implements IMessenger

        Public Sub New()

        End Sub

        Public Sub AfficherMessage(Prompt As String, Optional ByVal Title As Object = Nothing) Implements IMessenger.AfficherMessage
            ' Arrow is the value restored if reading the current override throws.
            Dim cursor As Input.Cursor = Input.Cursors.Arrow
            Try
                cursor = Input.Mouse.OverrideCursor
                Input.Mouse.OverrideCursor = Input.Cursors.Arrow
            Catch ex As Exception

            End Try
            If IsNothing(Title) Then
                Title = NOM_APPLI_AFFICHAGE
            End If
            MsgBox(Prompt, , Title)
            Try
                ' Restores the earlier override, which may be Nothing, meaning no override.
                Input.Mouse.OverrideCursor = cursor
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Does nothing here, because answers always come from the user.
        ''' </summary>
        Public Sub SetReponseParDefaut(reponse As MsgBoxResult) Implements IMessenger.SetReponseParDefaut

        End Sub

        ''' <summary>
        ''' Returns the button the user picked, with the same cursor handling as AfficherMessage.
        ''' </summary>
        Function Demander(Prompt As String, Buttons As MsgBoxStyle, Optional ByVal Title As Object = Nothing) As MsgBoxResult Implements IMessenger.Demander
            Dim cursor As Input.Cursor = Input.Cursors.Arrow
            Try
                cursor = Input.Mouse.OverrideCursor
                Input.Mouse.OverrideCursor = Input.Cursors.Arrow
            Catch ex As Exception

            End Try
            If IsNothing(Title) Then
                Title = NOM_APPLI_AFFICHAGE
            End If
            Dim resp As MsgBoxResult
            resp = MsgBox(Prompt, Buttons, Title)
            Try
                Input.Mouse.OverrideCursor = cursor
            Catch ex As Exception

            End Try

            Return resp
        End Function

    End Class
End Namespace
