''' <summary>
''' Particle-size chart of the Opti'pHibre page: one column per sieving class (indicators 30 to
''' 33), drawn as the printed sieving chart, on a scale common to all columns.
''' </summary>
Public Class TailleDesParticules

    Private Const HAUTEUR As Single = 150
    Private Const MARGE As Single = 15

    ''' <summary>
    ''' One drawn column; the positions are pixels from the top of the column.
    ''' </summary>
    Public Class Colonne
        Public Property Nom As String
        Public Property ValeurTexte As String
        Public Property HautMax As Single
        Public Property HautMin As Single
        Public Property HautBande As Single
        Public Property HauteurBande As Single
        Public Property HautMarque As Single
        Public Property HautTexte As Single
    End Class

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns False when the production has no reference for any sieving class.
    ''' </summary>
    Public Function Init(ByVal ration As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim donnees As DonneesCalcul = ration.EtapeEnCours.Donnees
        Dim lignes As New List(Of Tuple(Of IndicateurProduction, Single))
        For code As Integer = Declarations.CodesIndicateurs.TailleParticules4 To Declarations.CodesIndicateurs.TailleParticules19
            Dim indic As IndicateurProduction = IndicateurProductionRepository.GetElement(ration.Code_production.Value, ration.Code_race.Value, code, 0, -1)
            If Not IsNothing(indic) Then lignes.Add(Tuple.Create(indic, GestionCalcul.RenvoieValeurTamisage(code, donnees, ration)))
        Next
        If lignes.Count = 0 Then
            icColonnes.ItemsSource = Nothing
            Return False
        End If

        ' Pixels per value unit: the largest bound or value of all classes fills the column.
        Dim echelle As Single = lignes.Max(Function(l) Math.Max(CSng(l.Item1.Max), l.Item2))
        Dim pixelsParUnite As Single = If(echelle > 0, HAUTEUR / echelle, 0)
        icColonnes.ItemsSource = lignes.Select(Function(l) New Colonne With {
            .Nom = l.Item1.IndicateurX.NomAffichage,
            .ValeurTexte = FunctionsApplication.Arrondi(l.Item2).ToString,
            .HautMax = MARGE + (echelle - CSng(l.Item1.Max)) * pixelsParUnite,
            .HautMin = MARGE + (echelle - CSng(l.Item1.Min)) * pixelsParUnite,
            .HautBande = MARGE + (echelle - CSng(l.Item1.Max2)) * pixelsParUnite,
            .HauteurBande = Math.Max(0, (CSng(l.Item1.Max2) - CSng(l.Item1.Min2)) * pixelsParUnite),
            .HautMarque = MARGE + (echelle - l.Item2) * pixelsParUnite - 5,
            .HautTexte = MARGE + (echelle - l.Item2) * pixelsParUnite - 20}).ToList()
        Return True
    End Function

End Class
