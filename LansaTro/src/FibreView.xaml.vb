''' <summary>
''' Shows a ration's fibre data by filling a new FibreView, binding it as DataContext and returning
''' that view's Rafraichit result.
''' </summary>
Public Class Fibre

    Dim rationEnCours As Ration
    Public Sub New()

        InitializeComponent()
        GestionApplication.TraduireForm(Me)

    End Sub

    Public Function Rafraichit(ByVal newRation As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim retour As Boolean

        Dim vueFibre As New FibreView
        retour = vueFibre.Rafraichit(newRation, Nothing)

        Me.DataContext = vueFibre

        ' Moves stkArrow vertically on its parent Canvas to the view's computed TopArrow.
        System.Windows.Controls.Canvas.SetTop(Me.stkArrow, vueFibre.TopArrow)

        Return retour
    End Function

End Class
