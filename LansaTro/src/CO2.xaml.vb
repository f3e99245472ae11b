''' <summary>
''' Shows CO2 data for a ration by filling a new CO2View, binding it as DataContext and placing the
''' arrow panel from its TopArrow value.
''' </summary>
Public Class CO2
    Private rationEnCours As Ration

    Public Function Rafraichit(ByVal newRation As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim retour As Boolean
        Dim leView As CO2View

        leView = New CO2View
        retour = leView.Rafraichit(newRation, Nothing)
        Me.DataContext = leView

        ' TopArrow 0, 1 or 2 sets the arrow's top to 0, 20 or 40; any other value leaves the arrow
        ' where it was.
        Select Case leView.TopArrow
            Case 0
                Canvas.SetTop(stkArrow, 0)
            Case 1
                Canvas.SetTop(stkArrow, 20)
            Case 2
                Canvas.SetTop(stkArrow, 40)
        End Select

        Return retour
    End Function

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent, once the controls it translates exist.
        GestionApplication.TraduireForm(Me)
    End Sub
End Class
