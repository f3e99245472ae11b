' Prepares values that a WPF view binds to for two chart elements. LigneApportsBesoinsView turns a
' supply and need pair for one nutrient into formatted text, a bar width, a colour brush and a
' tooltip. NDFindigView places an arrow for the NDFindig value on a scale of five stacked zones
' whose limits come from a production indicator. Each class is filled by one call, Init or
' Rafraichit, which sets its properties directly; none of the properties raise change
' notification. Rafraichit also decides whether its scale is visible and reports this through its
' return value.
Imports Sandifeed.Utilities
Imports System.Windows

''' <summary>
''' Holds one row of a supply/need bar chart; each property wraps a plain field, and Init computes
''' all of them from raw numbers in one pass, while Cacher only hides the row.
''' </summary>
Public Class LigneApportsBesoinsView

    Private _Nom As String
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(value As String)
            _Nom = value
        End Set
    End Property

    Private _Affiche As Windows.Visibility
    Public Property Affiche() As Windows.Visibility
        Get
            Return _Affiche
        End Get
        Set(value As Windows.Visibility)
            _Affiche = value
        End Set
    End Property

    Private _ValeurApp As String
    Public Property ValeurApp() As String
        Get
            Return _ValeurApp
        End Get
        Set(value As String)
            _ValeurApp = value
        End Set
    End Property

    Private _ValeurBes As String
    Public Property ValeurBes() As String
        Get
            Return _ValeurBes
        End Get
        Set(value As String)
            _ValeurBes = value
        End Set
    End Property

    Private _ValeurAppSU As String
    Public Property ValeurAppSU() As String
        Get
            Return _ValeurAppSU
        End Get
        Set(value As String)
            _ValeurAppSU = value
        End Set
    End Property

    Private _ValeurBesSU As String
    Public Property ValeurBesSU() As String
        Get
            Return _ValeurBesSU
        End Get
        Set(value As String)
            _ValeurBesSU = value
        End Set
    End Property

    Private _WidthApp As Single
    Public Property WidthApp() As Single
        Get
            Return _WidthApp
        End Get
        Set(value As Single)
            _WidthApp = value
        End Set
    End Property

    Private _WidthPourcentage As Single
    Public Property WidthPourcentage() As Single
        Get
            Return _WidthPourcentage
        End Get
        Set(value As Single)
            _WidthPourcentage = value
        End Set
    End Property

    Private _RectFill As Windows.Media.SolidColorBrush
    Public Property RectFill() As Windows.Media.SolidColorBrush
        Get
            Return _RectFill
        End Get
        Set(value As Windows.Media.SolidColorBrush)
            _RectFill = value
        End Set
    End Property

    Private _ToolTip As String
    Public Property ToolTip() As String
        Get
            Return _ToolTip
        End Get
        Set(value As String)
            _ToolTip = value
        End Set
    End Property

    Public Sub Cacher()
        Affiche = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The name comes from nomGraphe unless it is empty, otherwise from the nutrient's
    ''' abbreviation. virgule sets both the decimals shown and the rounding used for the bar ratio,
    ''' and Math.Round accepts only 0 to 15 digits.
    ''' </summary>
    Public Sub Init(nomGraphe As String, codeNutriment As Integer, valApp As Single, valBes As Single, virgule As Integer, couleur As GraphColor, nutriments As List(Of NutrimentCalcul))

        Affiche = Visibility.Visible
        If Not nomGraphe = "" Then
            Nom = nomGraphe
        Else
            Nom = RenvoieNom(codeNutriment, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION")
        End If

        Dim valAppT As String
        Dim valBesT As String
        ' Format with '#' drops trailing zeros, so 12.50 with virgule 2 prints 12.5 and 3 with
        ' virgule 1 prints 3. Any virgule other than 0 or 1, including a negative one, shows up to
        ' two decimals.
        If virgule = 0 Then
            valAppT = Format(Val(valApp), "##0")
            valBesT = Format(Val(valBes), "##0")
        ElseIf virgule = 1 Then
            valAppT = Format(Val(valApp), "##0.#")
            valBesT = Format(Val(valBes), "##0.#")
        Else
            valAppT = Format(Val(valApp), "##0.##")
            valBesT = Format(Val(valBes), "##0.##")
        End If
        ' ValeurAppSU and ValeurBesSU hold the same formatted numbers without the translated
        ' prefix that ValeurApp and ValeurBes add.
        ValeurAppSU = valAppT
        ValeurBesSU = valBesT

        ValeurApp = Traduire("apport : ", False, False, "") & valAppT
        ValeurBes = Traduire("besoin : ", False, False, "") & valBesT

        ' The full bar is 175 units, or 65 when the Icownic flag is set; a supply equal to the
        ' need fills exactly this width.
        Dim widthMaxBarres As Single = 175
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            widthMaxBarres = 65
        End If

        ' The ratio uses values rounded to the shown precision, so the bar matches the printed
        ' numbers. With supply 180, need 200 and virgule 0, WidthApp = 175 * 180 / 200 = 157.5 and
        ' WidthPourcentage = 0.9. The ratio is not capped, so supply above need gives a bar wider
        ' than the maximum. A need that rounds to zero gives a full bar at 100 %.
        If Math.Round(valBes, virgule) <> 0 Then
            WidthApp = (widthMaxBarres * Val(Math.Round(valApp, virgule)) / Val(Math.Round(valBes, virgule)))
            WidthPourcentage = Val(Math.Round(valApp, virgule)) / Val(Math.Round(valBes, virgule))
        Else
            WidthApp = widthMaxBarres
            WidthPourcentage = 1
        End If

        ' A colour outside the three handled cases leaves RectFill as it was after any earlier
        ' Init, and FindResource throws if the key is absent from the application resources.
        Select Case couleur
            Case GraphColor.Red
                RectFill = CType(Application.Current.FindResource("ColorRed"), Windows.Media.SolidColorBrush)
            Case GraphColor.Orange
                RectFill = CType(Application.Current.FindResource("ColorOrange"), Windows.Media.SolidColorBrush)
            Case GraphColor.Green
                RectFill = CType(Application.Current.FindResource("ColorGreen"), Windows.Media.SolidColorBrush)
        End Select

        ' With no nutrient list the tooltip keeps its earlier value. SingleOrDefault throws when
        ' two entries share the code and yields the default Valeur when none matches; the value is
        ' passed through Arrondi and followed by the translated g/kgMSI unit.
        If Not IsNothing(nutriments) Then
            Dim valeurNutriment As Single = Val(nutriments.Where(Function(nutr) nutr.Code_nutriment = codeNutriment).Select(Function(nutr) nutr.Valeur).SingleOrDefault)
            ToolTip = Nom & " : " & Arrondi(valeurNutriment) & Traduire("g/kgMSI", False, False, "")
        End If
    End Sub

End Class

Public Class LigneIndicateurEconomiqueView
End Class

''' <summary>
''' Positions a marker on a vertical scale of five stacked zones for the NDFindig value; Rafraichit
''' fills every property and returns whether the scale should be shown.
''' </summary>
Public Class NDFindigView

    Private _AfficheNDFindig As Windows.Visibility
    Public Property AfficheNDFindig() As Windows.Visibility
        Get
            Return _AfficheNDFindig
        End Get
        Set(value As Windows.Visibility)
            _AfficheNDFindig = value
        End Set
    End Property

    Private _ValeurNDFindig As Single
    Public Property ValeurNDFindig() As Single
        Get
            Return _ValeurNDFindig
        End Get
        Set(value As Single)
            _ValeurNDFindig = value
        End Set
    End Property

    Private _Valeur As String
    Public Property Valeur() As String
        Get
            Return _Valeur
        End Get
        Set(value As String)
            _Valeur = value
        End Set
    End Property

    Private _TopArrow As Single
    Public Property TopArrow() As Single
        Get
            Return _TopArrow
        End Get
        Set(value As Single)
            _TopArrow = value
        End Set
    End Property

    Private _PoucentageZone As Single
    Public Property PoucentageZone() As Single
        Get
            Return _PoucentageZone
        End Get
        Set(value As Single)
            _PoucentageZone = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the data of the ration's current step when no data is passed. Returns False and
    ''' collapses the scale when the indicator is missing, when a threshold cannot be parsed, or
    ''' when the rounded value is not above zero.
    ''' </summary>
    Public Function Rafraichit(RationEnCours As Ration, Optional donneesEnCours As DonneesCalcul = Nothing) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(donneesEnCours) Then donneesEnCours = RationEnCours.EtapeEnCours.Donnees
        Dim ind = IndicateurProductionRepository.GetElement(RationEnCours.Code_production, RationEnCours.Code_race, 43, 0, -1)
        If IsNothing(ind) Then
            AfficheNDFindig = Visibility.Collapsed
            Return False
        End If
        ' Zone heights come from the cumulative boundaries 39, 52, 77, 95 and 105, giving 39, 13,
        ' 25, 18 and 10, so the whole scale measures 105.
        Dim tailleZone1 = 39
        Dim tailleZone2 = 52 - tailleZone1
        Dim tailleZone3 = 77 - tailleZone2 - tailleZone1
        Dim tailleZone4 = 95 - tailleZone3 - tailleZone2 - tailleZone1
        Dim tailleZone5 = 105 - tailleZone4 - tailleZone3 - tailleZone2 - tailleZone1
        Dim ndfIndig = CSng(Val(donneesEnCours.IndicateurDonneesViewModel.ListeIndicateursCalcul.NdfIndig))
        ' Math.Round rounds halves to even, so 38.5 becomes 38; the zone comparisons and the
        ' displayed text both use this whole number.
        ValeurNDFindig = Math.Round(ndfIndig)

        Try
            ' The top of the scale is Max raised by the gap between Min2 and Min, so the first
            ' zone spans that same width above Max; a value at or above this top puts the arrow at
            ' 0.
            Dim maxAffichage As Single = (ind.Max + (ind.Min2 - ind.Min))

            ' The leading 0 pairs with the top threshold, so a value at or above it gets a
            ' zero-length zone. The initial TopArrow of 105 is the bottom of the scale and is kept
            ' when no threshold matches.
            Dim listeLongueur = {0, tailleZone1, tailleZone2, tailleZone3, tailleZone4, tailleZone5}.ToList
            TopArrow = listeLongueur.Sum()
            Dim baseMin = maxAffichage
            Dim indZone = 0
            Dim baseMinPlusZones = 0.0F
            Dim coeff = 1
            ' The zone walk assumes these thresholds fall from top to bottom. Single.Parse follows
            ' the current culture, and text it cannot read lands in the Catch, which hides the
            ' scale.
            Dim classeNdfInd = {maxAffichage, Single.Parse(ind.Max), Single.Parse(ind.Max2), Single.Parse(ind.Min3), Single.Parse(ind.Min2), Single.Parse(ind.Min)}

            ' Thresholds run from the top down. The first one at or below the value picks the
            ' zone, and the value is placed proportionally inside it. With a top of 45, Max 40,
            ' Max2 35 and a value of 38, PoucentageZone is 0.4 and TopArrow = 39 + 13 * 0.4 =
            ' 44.2. A value below Min matches nothing and leaves the arrow at the bottom of the scale.
            For Each classeMax In classeNdfInd
                If ValeurNDFindig >= classeMax Then
                    ' On the first pass baseMin starts at the top, and two equal consecutive
                    ' thresholds leave a zero-width span; both cases give 0 instead of dividing by
                    ' zero.
                    If classeMax = baseMin Then
                        PoucentageZone = 0
                    Else
                        PoucentageZone = (ValeurNDFindig - baseMin) / (classeMax - baseMin)
                    End If
                    TopArrow = baseMinPlusZones + (coeff * listeLongueur(indZone)) * PoucentageZone
                    Exit For
                Else
                    ' On a miss, the current threshold becomes the upper bound of the next zone,
                    ' and the height of the zone just passed is added to the arrow offset.
                    baseMin = classeMax
                    baseMinPlusZones += listeLongueur(indZone)
                    indZone += 1
                End If
            Next
            Console.WriteLine(TopArrow)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            AfficheNDFindig = Visibility.Collapsed
            Return False
        End Try

        ' Valeur receives the rounded number converted implicitly to text.
        Valeur = ValeurNDFindig
        If ValeurNDFindig > 0 Then
            AfficheNDFindig = Visibility.Visible
            Return True
        Else
            AfficheNDFindig = Visibility.Collapsed
            Return False
        End If

    End Function
End Class
