' Computes, for one nutrient of a ration, the boundary values and band widths of a coloured gauge
' and where the current intake falls on it, and exposes them all as properties for the view to
' bind. Rafraichit first resolves the nutrient and a requirement, taken from the ration's
' specification, from a fixed rule for nutrients 31 and 33, or from a mineral equation. It then
' builds six boundaries, either from satisfaction-state equations or from multiples of that
' requirement. Every width, the marker margin, the bar height and the colour are derived from
' those boundaries and their min–max range. Cacher hides the view, and only a later Rafraichit
' with a resolvable nutrient shows it again.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Media
Imports Declarations
Public Class CourbeCristalSystemView
    ''' <summary>
    ''' Set at the start of each Rafraichit call and read only within that call.
    ''' </summary>
    Private RationEnCours As Ration
    Public Property Nom As String
    Public Property UniteMesure As String
    Public Property Affiche As Visibility
    Public Property AfficheApports As Visibility = Visibility.Visible
    ''' <summary>
    ''' Valeur1 to Valeur6 hold the six rounded boundaries in ascending band order; a boundary of 0
    ''' means that state has no equation or no value.
    ''' </summary>
    Public Property Valeur1 As String
    Public Property Valeur2 As String
    Public Property Valeur3 As String
    Public Property Valeur4 As String
    Public Property Valeur5 As String
    Public Property Valeur6 As String
    ''' <summary>
    ''' Width1 to Width5 are pixel widths of the bands between consecutive boundaries, scaled so
    ''' that the full min–max range spans 500, and never negative.
    ''' </summary>
    Public Property Width1 As Single
    Public Property Width2 As Single
    Public Property Width3 As Single
    Public Property Width4 As Single
    Public Property Width5 As Single
    Public Property ValeurApp As String
    Public Property ValeurBes As String
    Public Property WidthApp As Single
    Public Property RectFill As SolidColorBrush
    Public Property ToolTip As String
    Public Property Heigth As Single
    Public Property HeigthPourcentage As Single
    Public Property AfficheValeurs As Visibility

    Public Property AfficheValeur5 As Visibility
    Public Property AfficheValeur6 As Visibility

    Public Property GraphColor As GraphColor
    ''' <summary>
    ''' Fraction of the min–max range at which the intake sits; it can fall below 0 or above 1 when
    ''' the intake is outside the range.
    ''' </summary>
    Public Property position As Single
    Public Property CourbeMargin As Thickness
    Public Property Color As SolidColorBrush

    Public Sub Cacher()
        Affiche = Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' If no nutrient is given and codeNutriment is not positive, nothing is changed, so every
    ''' property keeps its value from the previous call.
    ''' </summary>
    Public Sub Rafraichit(ByVal ration As Ration, ByVal nutrimentEnCours As NutrimentCalcul, Optional ByVal donneesEnCours As DonneesCalcul = Nothing, Optional codeNutriment As Integer = -1)
        EcritFunctionName([MethodBase].GetCurrentMethod)
        RationEnCours = ration
        Dim Delta As Single

        Dim IcnueBesMini As Single = 0
        Dim IcnueBesMax As Single = 0

        If IsNothing(donneesEnCours) Then donneesEnCours = ration.EtapeEnCours.Donnees
        If IsNothing(nutrimentEnCours) AndAlso codeNutriment > 0 Then
            ' The nutrient is built from its code with Valeur 0, so the intake computed below is
            ' zero and only the requirement bands carry information.
            nutrimentEnCours = New NutrimentCalcul With {.Code_nutriment = codeNutriment, _
                                                         .NutrimentX = NutrimentRepository.GetElementByCode(codeNutriment), _
                                                         .Valeur = 0}
        End If
        If Not IsNothing(nutrimentEnCours) Then
            Dim NutrimentApp As Single = nutrimentEnCours.Valeur

            Affiche = Visibility.Visible

            ' With the Icownic flag set, nutrients 31 and 33 get a translated fixed label instead
            ' of the name looked up by code.
            If nutrimentEnCours.NutrimentX.Code_nutriment = 31 And GestionInterfaces.ApplicationJalveLio.Icownic Then
                Nom = Traduire("P opti")
            ElseIf nutrimentEnCours.NutrimentX.Code_nutriment = 33 And GestionInterfaces.ApplicationJalveLio.Icownic Then
                Nom = Traduire("Ca opti")
            Else
                Nom = RenvoieNom(nutrimentEnCours.NutrimentX.Code_nutriment.ToString, "NUTRIMENT")
            End If

            UniteMesure = nutrimentEnCours.NutrimentX.Unite_mesureX.NomTraduction

            If nutrimentEnCours.Code_nutriment = 31 Or nutrimentEnCours.Code_nutriment = 33 Then
                ' The last argument is True only for nutrients 31 and 33; the variables filled
                ' here are the ones the equation evaluations below read.
                donneesEnCours.RemplitVariablesEquationCristal(nutrimentEnCours, RationEnCours, True)
            Else
                donneesEnCours.RemplitVariablesEquationCristal(nutrimentEnCours, RationEnCours, False)
            End If

            Dim list As List(Of Single) = New List(Of Single)
            ' Type-3 equations for this production and nutrient, later split by satisfaction state
            ' 1 to 6; SingleOrDefault below throws if a state has more than one.
            Dim resultatEv As List(Of EquationBesoinOligo) = (From eq In db.EquationBesoinOligo _
         Where _
             eq.Code_production = RationEnCours.Code_production AndAlso _
             eq.Code_nutriment = nutrimentEnCours.Code_nutriment AndAlso _
             eq.Code_type_equation = 3).ToList()

            Dim FoundMinimumIcnue As Boolean = False
            If Not IsNothing(RationEnCours.CdcEnCours) Then
                ' Only the first specification entry matching the nutrient is looked at; if its
                ' Mini is Nothing, the requirement is computed below instead.
                For Each nutri As EvremexCDCNutrimentCommun In RationEnCours.CdcEnCours.ListeNutriments
                    If nutri.Code_nutriment = nutrimentEnCours.Code_nutriment Then
                        If Not IsNothing(nutri.Mini) Then
                            IcnueBesMini = nutri.Mini
                            FoundMinimumIcnue = True
                        End If

                        Exit For
                    End If
                Next
            End If

            If Not FoundMinimumIcnue Then


                ' For the three production codes listed, nutrients 31 and 33 under Icownic take
                ' their requirement straight from the rounded Besoins values rather than from an
                ' equation.
                If GestionInterfaces.ApplicationJalveLio.Icownic And {CodesProductions.VLDL, CodesProductions.VLML, CodesProductions.VLFL}.Contains(RationEnCours.Code_production) And (nutrimentEnCours.Code_nutriment = 31 Or nutrimentEnCours.Code_nutriment = 33) Then
                    If nutrimentEnCours.Code_nutriment = 31 Then
                        IcnueBesMini = Math.Round(CDbl(donneesEnCours.Besoins.P), 0)
                    Else
                        IcnueBesMini = Math.Round(CDbl(donneesEnCours.Besoins.Ca), 0)
                    End If
                Else
                    ' The phase code is converted with Val before comparison; if no type-2
                    ' equation matches, the requirement stays 0.
                    Dim resulMinMax As EquationBesoinMineral = (From eq In db.EquationBesoinMineral Where eq.Code_production = RationEnCours.Code_production AndAlso eq.Code_phase = Val(RationEnCours.Code_phase) AndAlso eq.Code_nutriment = nutrimentEnCours.Code_nutriment AndAlso eq.Code_type_equation = 2).SingleOrDefault()

                    If Not IsNothing(resulMinMax) Then

                        IcnueBesMini = Arrondi(VariableEquationViewModel.EvalueEquation(resulMinMax.Equation, donneesEnCours.VariableEquationViewModel.ListeVariablesNutrimentCristal))

                        If GestionInterfaces.ApplicationJalveLio.Icownic Then
                            If nutrimentEnCours.Code_nutriment = 31 Then
                                ' Under Icownic the evaluated requirement is scaled by a
                                ' per-workshop coefficient and rounded to a whole number.
                                IcnueBesMini = Math.Round(IcnueBesMini * Ration.RenvoieCoeffPCaOpti(RationEnCours.ProductionX.Code_atelier, RationEnCours.Code_production, 31))
                            ElseIf nutrimentEnCours.Code_nutriment = 33 Then
                                IcnueBesMini = Math.Round(IcnueBesMini * Ration.RenvoieCoeffPCaOpti(RationEnCours.ProductionX.Code_atelier, RationEnCours.Code_production, 33))
                            End If
                        End If
                    End If

                End If
            End If

            ' The requirement is captured here, before IcnueBesMini is reused below as the lower
            ' bound of the gauge, so the bar height stays relative to the requirement.
            ValeurBes = IcnueBesMini

            If GestionInterfaces.ApplicationJalveLio.Icownic And {CodesProductions.VLDL, CodesProductions.VLML, CodesProductions.VLFL}.Contains(RationEnCours.Code_production) And (nutrimentEnCours.Code_nutriment = 31 Or nutrimentEnCours.Code_nutriment = 33) Then
                If nutrimentEnCours.Code_nutriment = 31 Then
                    ' Boundaries are fixed multiples of the rounded requirement. For 1000 they are
                    ' 0, 961.54, 1000, 1200, 1400 and 3000, giving a range of 0 to 3000.
                    Dim convertedOpti As Int32 = Math.Round(CDbl(IcnueBesMini), 0)
                    list.Add(0)
                    list.Add(convertedOpti / 1.04)
                    list.Add(convertedOpti)
                    list.Add(convertedOpti * 1.2)
                    list.Add(convertedOpti * 1.4)
                    list.Add(convertedOpti * 3)
                    IcnueBesMini = 0
                    IcnueBesMax = convertedOpti * 3
                Else
                    Dim convertedOpti As Int32 = Math.Round(CDbl(IcnueBesMini), 0)
                    ' Only four boundaries are used for nutrient 33; the two trailing zeros make
                    ' the top two values hidden and leave the last coloured band open.
                    list.Add(0)
                    list.Add(convertedOpti / 1.15)
                    list.Add(convertedOpti)
                    list.Add(convertedOpti * 3)
                    list.Add(0)
                    list.Add(0)
                    IcnueBesMini = 0
                    IcnueBesMax = convertedOpti * 3
                End If
            Else
                ' A missing state adds 0 so list indexes always match the states. The lower bound
                ' starts at state 1's value and then drops to the smallest positive value; the
                ' upper bound is the largest value found.
                For i As Integer = 1 To 6
                    Dim resultat As IEnumerable(Of EquationBesoinOligo) = From liste In resultatEv Where liste.Code_etat_satisfaction = i
                    Dim eval As String = (From liste In resultat Select liste.Equation).SingleOrDefault()
                    If Not IsNothing(eval) Then
                        list.Add(VariableEquationViewModel.EvalueEquation(eval, donneesEnCours.VariableEquationViewModel.ListeVariablesNutrimentCristal))
                        If i = 1 Then IcnueBesMini = list(i - 1)
                        If list(i - 1) < IcnueBesMini And list(i - 1) > 0 Then IcnueBesMini = list(i - 1)
                        If list(i - 1) > IcnueBesMax Then IcnueBesMax = list(i - 1)
                    Else
                        list.Add(0)
                    End If
                Next
            End If

            Delta = (IcnueBesMax - IcnueBesMini) + 0.001 'Pour eviter /0

            Valeur1 = Arrondi(list(0))
            Valeur2 = Arrondi(list(1))
            ' Example with boundaries 10, 20, 30, 40, 0, 0: Delta is 30.001 and Width1 = 10 /
            ' 30.001 * 500 ≈ 166.7, while Width4 clamps (0 − 40) to 0.
            Width1 = Math.Max(0, ((list(1) - list(0)) / Delta) * 500)

            Valeur3 = Arrondi(list(2))
            Width2 = Math.Max(0, ((list(2) - list(1)) / Delta) * 500)

            Valeur4 = Arrondi(list(3))
            Width3 = Math.Max(0, ((list(3) - list(2)) / Delta) * 500)

            If list(3) = 0 Then
                AfficheValeur5 = Visibility.Collapsed
                AfficheValeur6 = Visibility.Collapsed
                ' The top band is open: it spans the whole range (Delta), which is 500 on this scale.
                Width3 = 500
            Else
                If list(4) = 0 Then
                    AfficheValeur5 = Visibility.Collapsed
                    AfficheValeur6 = Visibility.Collapsed
                Else
                    AfficheValeur5 = Visibility.Visible
                    If (list(5) = 0) Then
                        AfficheValeur6 = Visibility.Collapsed
                    Else
                        AfficheValeur6 = Visibility.Visible
                    End If
                End If
            End If

            Valeur5 = Arrondi(list(4))
            Width4 = Math.Max(0, ((list(4) - list(3)) / Delta) * 500)

            Valeur6 = Arrondi(list(5))
            Width5 = Math.Max(0, ((list(5) - list(4)) / Delta) * 500)

            ' Users who are not administrators see the bands without any boundary labels.
            If Not ADMINISTRATEUR Then
                AfficheValeurs = Visibility.Collapsed
                AfficheValeur5 = Visibility.Collapsed
                AfficheValeur6 = Visibility.Collapsed
            End If

            ' Intake is the nutrient's value multiplied by MSTI from the current data.
            Dim ApportsEnCours As Single = NutrimentApp * donneesEnCours.Apports.MSTI

            ValeurApp = Arrondi(ApportsEnCours)

            If nutrimentEnCours.Code_nutriment = 31 Then
                ' For nutrients 31 and 33 the intake is rounded to a whole number, and that
                ' rounded value is also used for the position and the colour test, so they match
                ' the label.
                ValeurApp = Math.Round(CDbl(ApportsEnCours))
                ApportsEnCours = ValeurApp
            ElseIf nutrimentEnCours.Code_nutriment = 33 Then
                ValeurApp = Math.Round(CDbl(ApportsEnCours))
                ApportsEnCours = ValeurApp
            End If

            position = (ApportsEnCours - IcnueBesMini) / Delta

            ' The marker's left margin moves 503 pixels across the full range starting from 365.
            ' An intake at the midpoint (position 0.5) gives a margin of about 113.5.
            CourbeMargin = New Thickness(365 - (position * 503), 0, 0, 0)

            ' Height is 225 times the intake-to-requirement ratio, computed from the displayed
            ' strings converted back to Double.
            Heigth = 225 * CDbl(ValeurApp) / CDbl(ValeurBes)
            HeigthPourcentage = CDbl(ValeurApp) / CDbl(ValeurBes)

            Affiche = Visibility.Visible

            AfficheApports = Visibility.Visible

            ' Bands are tested in ascending order: red, orange, green, orange, red. A zero upper
            ' boundary leaves its band open. With boundaries 0, 961.54, 1000, 1200 an intake of
            ' 980 is orange and 1100 is green.
            If ApportsEnCours < list(0) Then
                AfficheApports = Visibility.Collapsed
            ElseIf ApportsEnCours < list(1) Then
                Color = CType([Application].Current.FindResource("ColorRed"), SolidColorBrush)
                GraphColor = GraphColor.Red
            ElseIf ApportsEnCours < list(2) Then
                Color = CType([Application].Current.FindResource("ColorOrange"), SolidColorBrush)
                GraphColor = GraphColor.Orange
            ElseIf ApportsEnCours < list(3) Or list(3) = 0 Then
                Color = CType([Application].Current.FindResource("ColorGreen"), SolidColorBrush)
                GraphColor = GraphColor.Green
            ElseIf ApportsEnCours < list(4) Or list(4) = 0 Then
                Color = CType([Application].Current.FindResource("ColorOrange"), SolidColorBrush)
                GraphColor = GraphColor.Orange
            ElseIf ApportsEnCours <= list(5) Or list(5) = 0 Then
                Color = CType([Application].Current.FindResource("ColorRed"), SolidColorBrush)
                GraphColor = GraphColor.Red
            Else
                ' Above the last boundary, or below the first, the intake marker is hidden and the
                ' colour keeps its previous value.
                AfficheApports = Visibility.Collapsed
            End If

        End If

    End Sub
End Class
