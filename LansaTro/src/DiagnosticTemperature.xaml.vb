' User control whose Init builds a TemperatureView from the indicators and breeding criteria, and
' binds it as DataContext only when that view accepts them.
Imports System.Windows.Controls

Public Class DiagnosticTemperature
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
    End Sub

    Public Function Init(ByVal indicateurs As IndicateursCalcul, criteresElevage As CriteresElevage) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim view As New TemperatureView
        ' A False result leaves any earlier DataContext in place.
        If view.Init(indicateurs, criteresElevage) Then
            DataContext = view
            Return True
        Else
            Return False
        End If

    End Function

End Class
