' Shows a ration plan as two charts filled from one table of rationing lines, and closes its host
' window when the banner's close button is clicked.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls

Public Class GraphiquePlanRationnement

#Region "attributes"

    Private rationEnCours As Ration
    Private pageParent As Rationnement

#End Region

#Region "constructeur"

    Public Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitFermer()
    End Sub

#End Region

    Public Sub Init(parent As Rationnement, ration As Ration, table As List(Of LigneRationnement))
        rationEnCours = ration
        grapheCIUFL.RafraichitUFLRationnement(table)
        grapheCIMAT.RafraichitPMSRationnement(table)
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' CType fails unless this control's direct parent is a Window.
        Dim parentWindow As Window = CType(Parent, Window)
        parentWindow.Close()
    End Sub
End Class
