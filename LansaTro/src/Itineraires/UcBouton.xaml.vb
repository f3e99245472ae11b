' Code-behind for a user control that starts a 400 ms DispatcherTimer while the mouse is over its
' canvas and stops it on leave, and can show or collapse its MEchelle element. The scale value
' Echelle is kept in step with the item whose Code_caracteristique is 13 in a late-bound
' characteristic list. Setting the list copies that item's value into Echelle. Setting Echelle
' writes the value back into every code-13 item.
Imports System.Linq
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.Windows.Forms

Namespace Itineraires

Public Class UcBouton
    Public MyTimer As DispatcherTimer
    Public Image As System.Windows.Controls.Image
    Public Xpos As Single
    Public Ypos As Single
    Public Property RationSelected As Integer
    Public IsScalable As Boolean = False
    Public bouton As BoutonApplicationJalvelio
    ''' <summary>
    ''' Scale starts at 100 until a list supplies a code-13 value.
    ''' </summary>
    Private _Echelle As Integer = 100
    ''' <summary>
    ''' Untyped and late-bound: items must expose Count, Code_caracteristique and Valeur at run
    ''' time.
    ''' </summary>
    Private _ListeCaracteristiques

    Public Sub New()
        ' The timer is created before InitializeComponent, so the mouse handlers wired by the XAML
        ' always find it.
        MyTimer = New DispatcherTimer
        MyTimer.Interval = TimeSpan.FromMilliseconds(400)
        InitializeComponent()
    End Sub

    Public Sub NoOptions()

    End Sub
    Public Sub MontreEchelle()
        MEchelle.Visibility=Visibility.Visible
    End Sub

    Public Sub HideEchelle()
        MEchelle.Visibility=Visibility.Collapsed
    End Sub
    Private Sub CanvasMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        MyTimer.Start()
    End Sub

    Private Sub CanvasMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        MyTimer.Stop()
    End Sub


    ''' <summary>
    ''' Depth-first search that checks each child before descending into it. It returns the first
    ''' descendant of type TChildItem, or Nothing when the subtree holds none.
    ''' </summary>
    Private Function FindVisualChild(Of TChildItem As DependencyObject)(obj As DependencyObject) As TChildItem
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is TChildItem Then
                Dim ControlBasic As TChildItem = CType(child, TChildItem)
                Return ControlBasic
            Else
                Dim result As TChildItem = FindVisualChild(Of TChildItem)(child)
                If result IsNot Nothing Then
                    Return result
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub ComboBoxGotFocus(sender As Object, e As RoutedEventArgs)

    End Sub
    Private Sub TxtTextGotFocus(sender As Object, e As RoutedEventArgs)

    End Sub
    Private Sub TxtTextTextChanged(sender As Object, e As TextChangedEventArgs)
    End Sub
    Public Property Echelle As Integer
        Get
            Return _Echelle
        End Get
        Set(value As Integer)
            _Echelle=value
            ' With no list, or an empty one, only the field changes.
            If Not IsNothing(ListeCaracteristiques) Then
                If ListeCaracteristiques.Count>0
                    ' Every code-13 item receives the value, not just the first.
                    For Each item In ListeCaracteristiques
                        If item.Code_caracteristique=13 Then
                            item.Valeur=Echelle
                        End If
                    Next
                End If
            End If
        End Set
    End Property
    Public Property ListeCaracteristiques As Object
        Get
            Return _ListeCaracteristiques
        End Get
        Set(value As Object)
            ' Reassigning the same list is ignored, so its values are not copied again.
            If Not FunctionsApplication.IsEquals(value, _ListeCaracteristiques) Then
                _ListeCaracteristiques=value
                If Not IsNothing(ListeCaracteristiques) Then
                    If ListeCaracteristiques.Count>0
                        For Each item In ListeCaracteristiques
                            If item.Code_caracteristique=13 AndAlso Not IsNothing(item.Valeur) Then
                                ' This goes through the Echelle setter, which rewrites all code-13
                                ' items. With code-13 values 80 then 120, the first pass sets both
                                ' to 80, so the second pass reads 80 and Echelle ends at 80.
                                Echelle=item.Valeur
                            End If
                        Next
                    End If
                End If
            End If
        End Set
    End Property

End Class
End Namespace
