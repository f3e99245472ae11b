''' <summary>
''' Verilait of a ration on the comparison screens; without data it takes the ration's current step.
''' </summary>
Public Class VerilaitRation

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration, Optional ByVal donnees As DonneesCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(donnees) Then donnees = ration.EtapeEnCours.Donnees
        Dim vue As New VerilaitView
        vue.Rafraichit(ration, donnees)
        Me.DataContext = vue
    End Sub

End Class

''' <summary>
''' The Verilait of the Icownic economic indicators: the same panel.
''' </summary>
Public Class VerilaitIcownic
    Inherits VerilaitRation
End Class
