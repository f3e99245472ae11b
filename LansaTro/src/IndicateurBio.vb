''' <summary>
''' Derives two whole-number values from the current step: PourC2 from the nutrient with code 144 in
''' ListeNutrimentsEtapeEnCours, and PourConcentres from the concentrate share of total dry matter
''' in apportsEnCours. Calculer sets both on every call, so earlier values never survive, and each
''' becomes Nothing when its input is missing or zero.
''' </summary>
Public Class IndicateurBIO
    Inherits CalculeIndicateur
    Private _pourC2 As Nullable(Of Single)
    Public Property PourC2() As Nullable(Of Single)
        Get
            Return _pourC2
        End Get
        Set(ByVal value As Nullable(Of Single))
            _pourC2 = value
        End Set
    End Property


    Private _pourConcentres As Nullable(Of Single)
    Public Property PourConcentres() As Nullable(Of Single)
        Get
            Return _pourConcentres
        End Get
        Set(ByVal value As Nullable(Of Single))
            _pourConcentres = value
        End Set
    End Property

    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' A Nothing list makes the LINQ query throw, so the dto's step list must be set first.
        Dim nutriments = dtoIndicateurs.ListeNutrimentsEtapeEnCours
        ' SingleOrDefault returns Nothing when no nutrient has code 144 and throws if several do.
        Dim nutrimentPourC2 = (From nutriment In nutriments
                                Where nutriment.Code_nutriment = 144
                                  Select nutriment).SingleOrDefault

        If IsNothing(nutrimentPourC2) Then
            PourC2 = Nothing
        Else
            ' Rounded to a whole number.
            PourC2 = CSng(Math.Round(nutrimentPourC2.Valeur, 0))
        End If

        ' Nothing rather than 0 separates "no dry matter" from a 0% concentrate share.
        If dtoIndicateurs.apportsEnCours.MSTI = 0 Then
            PourConcentres = Nothing
        Else
            ' Example: Concentres 6 and MSTI 20 give 30. Math.Round rounds halves to even, so 12.5
            ' becomes 12.
            PourConcentres = CSng(Math.Round(dtoIndicateurs.apportsEnCours.Concentres * 100 / dtoIndicateurs.apportsEnCours.MSTI, 0))
        End If

    End Sub

End Class
