' Shows a ration's CO2 impact: Rafraichit builds a CO2View from the ration, binds it as
' DataContext and positions the arrow image from its TopArrow value. The stored ration lets a
' right-click open the CO2 help panel. Hovering sets a help cursor that leaving clears.
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ImpactClimatique
    Inherits UserControl

    Dim rationEnCours As Ration

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        TraduireForm(Me)
    End Sub

    Private Sub ImpactClimatique_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        ' Mouse.OverrideCursor applies to the whole application, so MouseLeave must reset it to
        ' Nothing.
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    Private Sub ImpactClimatique_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub ImpactClimatique_MouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MyBase.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Does nothing until Rafraichit has set a ration, because rationEnCours is set only there.
        If rationEnCours IsNot Nothing Then AfficheAppui(Appuis.CO2, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Public Function Rafraichit(ByVal newRation As Ration) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim retour As Boolean
        Dim cO2View As New CO2View
        retour = cO2View.Rafraichit(newRation, Nothing)
        rationEnCours = newRation
        Me.DataContext = cO2View

        ' TopArrow 0, 1 or 2 moves the arrow down in 45-pixel steps, so 1 gives a Canvas top of
        ' 45; any other value leaves the arrow where it was.
        Select Case cO2View.TopArrow
            Case 0
                Canvas.SetTop(imgArrowGpH, 0)
            Case 1
                Canvas.SetTop(imgArrowGpH, 45)
            Case 2
                Canvas.SetTop(imgArrowGpH, 90)
        End Select
        Return retour
    End Function


End Class
