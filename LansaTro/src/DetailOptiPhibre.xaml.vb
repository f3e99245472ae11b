''' <summary>
''' Opti'pHibre diagnostic of the ration detail screen. Init fills an OptiPhibreView from the
''' ration and the XAML draws it.
''' </summary>
Public Class DetailOptiPhibre

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' indicateurs are the current step's indicators, which the view reads through the ration's
    ''' current step itself. Returns False when the diagnostic stays hidden.
    ''' </summary>
    Public Function Init(ByVal ration As Ration, ByVal indicateurs As IndicateursCalcul) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New OptiPhibreView
        Dim affiche As Boolean = vue.Init(ration)
        Me.DataContext = vue
        Return affiche
    End Function

End Class
