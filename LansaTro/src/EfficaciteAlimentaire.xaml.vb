' Shows a ration's feed-efficiency figures by building a fresh EfficaciteAlimentaireView on each
' Rafraichit call and setting it as the control's DataContext, which the XAML bindings then read.
' The ration kept by Rafraichit also drives the mouse handlers. Only for productions whose
' Code_atelier is 1, 4 or 5 does hovering switch the cursor to Help and a right-click call
' FunctionsApplication.AfficheAppui with Declarations.Appuis.Efficacite.
Imports System.Windows.Input
Public Class EfficaciteAlimentaire
    Dim rationEnCours As Ration
    Public Sub New()

        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Rafraichit les données
    ''' </summary>
    ''' <param name="newRation"></param>
    ''' <remarks></remarks>
    Public Sub Rafraichit(ByVal newRation As Ration, Optional ByVal detailRation As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Kept for the mouse handlers, which read its production once a ration has been set.
        rationEnCours = newRation
        Dim vueEfficaciteAlimentaire As New EfficaciteAlimentaireView
        vueEfficaciteAlimentaire.Rafraichit(newRation, detailRation)
        ' The view is filled before it becomes the DataContext, so the bindings see the refreshed
        ' values at once.
        Me.DataContext = vueEfficaciteAlimentaire
    End Sub


    ''' <summary>
    ''' Before the first Rafraichit call rationEnCours is Nothing, so the cursor is left unchanged.
    ''' </summary>
    Private Sub ImpactClimatique_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        If rationEnCours IsNot Nothing AndAlso (rationEnCours.ProductionX.Code_atelier = 1 Or rationEnCours.ProductionX.Code_atelier = 5 Or rationEnCours.ProductionX.Code_atelier = 4) Then
            Mouse.OverrideCursor = Cursors.Help
        End If
    End Sub

    ''' <summary>
    ''' Uses the same test as MouseEnter so that only an override set there is cleared.
    ''' Mouse.OverrideCursor applies to the whole application, so the Help cursor would otherwise
    ''' stay on outside this control.
    ''' </summary>
    Private Sub ImpactClimatique_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        If rationEnCours IsNot Nothing AndAlso (rationEnCours.ProductionX.Code_atelier = 1 Or rationEnCours.ProductionX.Code_atelier = 5 Or rationEnCours.ProductionX.Code_atelier = 4) Then
            Mouse.OverrideCursor = Nothing
        End If
    End Sub

    Private Sub ImpactClimatique_MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If rationEnCours IsNot Nothing AndAlso (rationEnCours.ProductionX.Code_atelier = 1 Or rationEnCours.ProductionX.Code_atelier = 5 Or rationEnCours.ProductionX.Code_atelier = 4) Then
            FunctionsApplication.AfficheAppui(Declarations.Appuis.Efficacite, Me, rationEnCours.ProductionX,
                                              rationEnCours.ProductionX.AtelierX, 0, Nothing)
        End If
    End Sub
End Class
