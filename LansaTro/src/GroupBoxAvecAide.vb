Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Group box titled by GroupName. With Expander, the title is a fold button that shows or hides
''' the content; the group opens unfolded.
''' </summary>
Public Class GroupBoxAvecAide
    Inherits GroupBox

    Private _groupName As String
    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            _groupName = value
            ' Both setters rebuild the header, so the result does not depend on the order in which
            ' markup sets GroupName and Expander.
            MettreAJourEntete()
        End Set
    End Property

    Private _expander As Boolean
    Public Property Expander As Boolean
        Get
            Return _expander
        End Get
        Set(value As Boolean)
            _expander = value
            MettreAJourEntete()
        End Set
    End Property

    ''' <summary>
    ''' Each rebuild with Expander on creates a new Expander that replaces the previous header. Its
    ''' handlers act on this group box's current Content.
    ''' </summary>
    Private Sub MettreAJourEntete()
        If Not _expander Then
            Header = _groupName
            Exit Sub
        End If
        Dim repli As New System.Windows.Controls.Expander With {.Header = _groupName, .IsExpanded = True}
        AddHandler repli.Expanded, Sub() AfficherContenu(True)
        AddHandler repli.Collapsed, Sub() AfficherContenu(False)
        Header = repli
    End Sub

    ''' <summary>
    ''' Only the Visibility of the Content is changed. A Content that is not a UIElement, such as a
    ''' plain string, is left as it is.
    ''' </summary>
    Private Sub AfficherContenu(visible As Boolean)
        Dim contenu = TryCast(Content, UIElement)
        If Not IsNothing(contenu) Then contenu.Visibility = If(visible, Visibility.Visible, Visibility.Collapsed)
    End Sub
End Class
