' Hosts content in a WPF window titled by UsersManager. Once its central frame has rendered, the
' window fits and centres itself in the screen work area. When it loads, it hides the main window.
' ShowLancement reveals a launch grid and forces it to be drawn at once.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class WindowVide
    Implements IDisposable

    Private windowCalcul As Boolean = False
    Private disposedValue As Boolean

    Public Sub New()
        InitializeComponent()
        ChangerIconeApplication(Me)
        Title = UsersManager.GetEnteteApplication()
    End Sub

    Public Sub InitCalcul()
        windowCalcul = True
    End Sub

    Private Sub FraCadreCentralContentRendered(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fraCadreCentral.ContentRendered
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim vHauteurEcran As Single
        Dim vLargeurEcran As Single

        vHauteurEcran = SystemParameters.WorkArea.Height
        vLargeurEcran = SystemParameters.WorkArea.Width

        ' Shrinking first keeps the centring below from going negative: a 2000-pixel-high window
        ' on a 1080-pixel work area becomes 1080 high, so Top = 0.
        If Me.Height > vHauteurEcran Then
            Me.Height = vHauteurEcran
        End If

        If Me.Width > vLargeurEcran Then
            Me.Width = vLargeurEcran
        End If
        'Centrer la fenêtre

        Me.Top = (vHauteurEcran - Me.Height) / 2
        ' Example: a work area 1920 wide and a window 1200 wide give Left = (1920 - 1200) / 2 =
        ' 360.
        Me.Left = (vLargeurEcran - Me.Width) / 2
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Window.Loaded
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Clears any cursor override, such as a wait cursor set before opening, and hides
        ' MyMainWindow when it exists.
        Mouse.OverrideCursor = Nothing
        If Not IsNothing(MyMainWindow) Then
            MyMainWindow.Hide()
        End If

    End Sub

    Private Shared EmptyDelegate As Action = Sub()
                                             End Sub

    Public Sub ShowLancement()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        grdLancement.Visibility = Visibility.Visible
        ' Invoking an empty delegate at Render priority blocks until the dispatcher has processed
        ' pending work of that priority or higher, so the grid is painted before the caller
        ' continues.
        Me.Dispatcher.Invoke(DispatcherPriority.Render, EmptyDelegate)
        Me.UpdateLayout()
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            Dim lProperty As System.Reflection.PropertyInfo
            For Each lProperty In Me.GetType.GetProperties
                For Each lSubProperty As System.Reflection.PropertyInfo In lProperty.GetType.GetProperties
                Next
            Next
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' N'apportez pas de modifications à cette méthode. Mettez le code de nettoyage de ancien
        ' au haut de la méthode Dispose(ByVal disposing As Boolean).
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
