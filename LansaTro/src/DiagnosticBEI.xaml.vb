' User control whose Init builds a DiagnosticBIOView from the indicators and binds it as
' DataContext only if that view's own Init succeeds.
Imports System.Windows.Controls

Public Class DiagnosticBIO
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
    End Sub

    Public Function Init(ByVal indicateurs As IndicateursCalcul) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim view As New DiagnosticBIOView
        ' On failure, DataContext keeps its previous value and False is returned.
        If view.Init(indicateurs) Then
            DataContext = view
            Return True
        Else
            Return False
        End If

    End Function

End Class
