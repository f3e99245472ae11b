' A TextBox that limits its content to digits, dots and minus signs, with at most one dot and at
' most VirguleMax digits after it. PreviewTextInput drops typed characters outside that set and
' saves the text as it was before the change. TextChanged then checks the whole resulting text. If
' that check fails, it puts back the last accepted text and restores the caret.
Imports System.Text.RegularExpressions
Imports System.Windows.Controls

Public Class NumericTextBox
    Inherits TextBox

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Matches any run of characters other than digits, dots or minus signs, so an empty string
    ''' passes.
    ''' </summary>
    Private Shared ReadOnly _regex As New Regex("[^0-9.-]+")
    Private _beforeChangementsText As String = ""
    Private _handleText As Boolean = False

    Private _startPosition As Integer = 0

    Private _virguleMax As Int32 = 3
    Public Property VirguleMax() As Int32
        Get
            Return _virguleMax
        End Get
        Set(ByVal value As Int32)
            _virguleMax = value
        End Set
    End Property

    Private Function IsTextAllowed(ByVal text As String) As Boolean
        Return Not _regex.IsMatch(text)
    End Function

    ''' <summary>
    ''' Returns True when the text breaks the dot rule: "1.2.3" splits into three parts, and with
    ''' VirguleMax 3, "1.2345" has four decimals.
    ''' </summary>
    Private Function IsVirguleAllowed(ByVal text As String) As Boolean
        Dim tab As String() = text.Split("."c)

        If tab.Count > 2 Then
            Return True
        End If

        If tab.Count > 1 Then
            If tab(1).Length > _virguleMax Then
                Return True

            End If
        End If

        Return False
    End Function

    Private Sub NumericTextBox_PreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles Me.PreviewTextInput

        Dim allowedText = IsTextAllowed(e.Text)
        e.Handled = Not allowedText

        If allowedText Then
            _beforeChangementsText = Me.Text
        End If

    End Sub

    Private Sub NumericTextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles Me.TextChanged

        Dim allowedText = IsTextAllowed(Me.Text)

        If allowedText Then
            allowedText = Not IsVirguleAllowed(Me.Text)

        End If
        e.Handled = allowedText

        If allowedText Then
            _beforeChangementsText = Me.Text
            Return

        End If

        ' Invalid text is replaced by the last accepted text, which may be empty.
        If Not allowedText Then

            ' Setting Text below raises TextChanged again, and this flag keeps the caret position
            ' from the first pass.
            If Not _handleText Then
                _startPosition = Me.SelectionStart
            End If

            _handleText = True
            Me.Text = _beforeChangementsText

            ' The restored text can be shorter than the old caret position, so the caret is
            ' clamped to the text's length.
            Me.SelectionStart = Math.Min(_startPosition, Me.Text.Length)

            _handleText = False
        End If
    End Sub

End Class
