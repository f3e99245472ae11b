''' <summary>
''' Chooses a red, orange or green status for each nutrient graph by comparing the requirement
''' (besoins) of a DonneesCalcul with its supply (apports). RenvoieCouleur routes by graph type and
''' production code to one rule method. Most rules read both values through RenvoieValeurArrondi,
''' which rounds with the decimal count from RenvoieArrondi, then compare them using the fraction
''' from RenvoieTolerancePourcentage or fixed ratios. The P and Ca rules can instead evaluate
''' per-production equations for satisfaction states, and fall back to a ratio comparison when their
''' Try block throws. Lysdi and Metdi show green on error.
''' </summary>
Public Class CouleursGraphe

    ''' <summary>
    ''' Gives the fraction by which besoins may exceed apports before the tolerance rules turn red.
    ''' For MAT (0.04) with apports 100, besoins up to 104 is orange and 104.1 is red. Ca allows
    ''' 0.15, and types without a case get 0.05.
    ''' </summary>
    Public Shared Function RenvoieTolerancePourcentage(TypeGraphe As GraphType) As Single

        Select Case TypeGraphe
            Case GraphType.MSTI
                Return 0.05
            Case GraphType.UFL
                Return 0.05
            Case GraphType.MAT
                Return 0.04
            Case GraphType.PMS
                Return 0.04
            Case GraphType.PDIN
                Return 0.04
            Case GraphType.PDIE
                Return 0.04
            Case GraphType.P
                Return 0.04
            Case GraphType.Ca
                Return 0.15
            Case GraphType.Lysdi
                Return 0.05
            Case GraphType.Metdi
                Return 0.05
            Case Else
                Return 0.05
        End Select

    End Function

    ''' <summary>
    ''' Gives the number of decimals used to round each graph's values. The function has no declared
    ''' type, so it returns Object, and the 0.05 for Lysdi, Metdi and other types becomes 0 when
    ''' callers store it in an Integer, so those values are rounded to whole numbers.
    ''' </summary>
    Public Shared Function RenvoieArrondi(TypeGraphe As GraphType)

        Select Case TypeGraphe
            Case GraphType.MSTI
                Return 1
            Case GraphType.UFL
                Return 1
            Case GraphType.MAT
                Return 0
            Case GraphType.PMS
                Return 0
            Case GraphType.PDIN
                Return 0
            Case GraphType.PDIE
                Return 0
            Case GraphType.P
                Return 0
            Case GraphType.Ca
                Return 0
            Case GraphType.Lysdi
                Return 0.05
            Case GraphType.Metdi
                Return 0.05
            Case Else
                Return 0.05
        End Select

    End Function

    ''' <summary>
    ''' Picks the field matching the graph type from a ListeApportsBesoins and rounds it; for
    ''' example, UFL 12.347 gives 12.3 with one decimal. The result is untyped, so callers convert
    ''' it, and a type without a case yields the constant 0.05 instead of a field.
    ''' </summary>
    Public Shared Function RenvoieValeurArrondi(appBes As ListeApportsBesoins, TypeGraphe As GraphType)

        Dim nbDecimales As Integer = RenvoieArrondi(TypeGraphe)
        Select Case TypeGraphe
            Case GraphType.MSTI
                Return Math.Round(appBes.MSTI, nbDecimales)
            Case GraphType.UFL
                Return Math.Round(appBes.UFL, nbDecimales)
            Case GraphType.MAT
                Return Math.Round(appBes.SystemeProteique.MAT, nbDecimales)
            Case GraphType.PMS
                Return Math.Round(appBes.SystemeProteique.PMS, nbDecimales)
            Case GraphType.PDIN
                Return Math.Round(appBes.SystemeProteique.PDIN, nbDecimales)
            Case GraphType.PDIE
                Return Math.Round(appBes.SystemeProteique.PDIE, nbDecimales)
            Case GraphType.P
                Return Math.Round(appBes.P, nbDecimales)
            Case GraphType.Ca
                Return Math.Round(appBes.Ca, nbDecimales)
            Case GraphType.Lysdi
                Return Math.Round(appBes.Lysdi, nbDecimales)
            Case GraphType.Metdi
                Return Math.Round(appBes.Metdi, nbDecimales)
            Case Else
                Return 0.05
        End Select

    End Function

    Public Shared Function RenvoieCouleur(donneesEnCours As DonneesCalcul, typeGraphe As GraphType,
                                   codeProduction As Integer, corrections As CorrectionsCalcul,
                                   Optional rationEnCours As Ration = Nothing) As GraphColor

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        ' The intake, energy and protein types use the lamb rule for production codes 54 and 55
        ' and the simple rule otherwise. PMS, P, Ca, Lysdi and Metdi each have their own rule, and
        ' any other type is green.
        Select Case typeGraphe
            Case GraphType.MSTI, GraphType.UFL, GraphType.MAT, GraphType.PDIN, GraphType.PDIE
                If (codeProduction = 54 Or codeProduction = 55) Then Return RenvoieCouleurAgneaux(donneesEnCours, typeGraphe) Else Return RenvoieCouleurSimple(donneesEnCours, typeGraphe)
            Case GraphType.PMS
                Return RenvoieCouleurPMS(donneesEnCours, codeProduction, typeGraphe)
            Case GraphType.P
                ' P and Ca read rationEnCours.EquationsOligo, so a ration must be passed for these
                ' types even though the parameter is optional.
                Return RenvoieCouleurP(donneesEnCours, corrections, codeProduction, rationEnCours.EquationsOligo, typeGraphe)
            Case GraphType.Ca
                Return RenvoieCouleurCa(donneesEnCours, corrections, codeProduction, rationEnCours.EquationsOligo, typeGraphe)
            Case GraphType.Lysdi
                Return RenvoieCouleurLysdi(donneesEnCours, typeGraphe)
            Case GraphType.Metdi
                Return RenvoieCouleurMetdi(donneesEnCours, typeGraphe)
            Case Else
                Return GraphColor.Green
        End Select

    End Function

    Public Shared Function RenvoieCouleurSimple(donneesEnCours As DonneesCalcul, typeGraphe As GraphType) As GraphColor

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        Dim tolerance As Single = RenvoieTolerancePourcentage(typeGraphe)
        Dim besoins As Single = RenvoieValeurArrondi(donneesEnCours.Besoins, typeGraphe)
        Dim apports As Single = RenvoieValeurArrondi(donneesEnCours.Apports, typeGraphe)

        ' Red when besoins exceed apports by more than the tolerance, orange for any smaller
        ' excess, and green when apports cover besoins. With MSTI (0.05) and apports 20, besoins
        ' 21.1 is red, 20.5 orange and 20 green.
        If besoins > apports * (1 + tolerance) Then Return GraphColor.Red Else If besoins > apports Then Return GraphColor.Orange _
                                                                                                   Else Return GraphColor.Green

    End Function

    Public Shared Function RenvoieCouleurAgneaux(donneesEnCours As DonneesCalcul, typeGraphe As GraphType) As GraphColor

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        Dim besoins As Single
        Dim apports As Single
        ' Rounds directly instead of through RenvoieArrondi: MAT to whole units, MSTI and UFL to
        ' two decimals. The last branch takes every type that is neither MAT nor MSTI.
        If typeGraphe = GraphType.MAT Then
            besoins = Math.Round(donneesEnCours.Besoins.SystemeProteique.MAT, 0)
            apports = Math.Round(donneesEnCours.Apports.SystemeProteique.MAT, 0)
        Else
            If typeGraphe = GraphType.MSTI Then
                besoins = Math.Round(donneesEnCours.Besoins.MSTI, 2)
                apports = Math.Round(donneesEnCours.Apports.MSTI, 2)
            Else
                besoins = Math.Round(donneesEnCours.Besoins.UFL, 2)
                apports = Math.Round(donneesEnCours.Apports.UFL, 2)
            End If
        End If

        ' Uses fixed shortfall ratios rather than the tolerance, and surplus is never penalised.
        ' With besoins 100, apports 89 is red (below 90%), 95 is orange (below 98%) and 99 is
        ' green.
        If besoins * 0.9 > apports Then Return GraphColor.Red Else If besoins * 0.98 > apports Then Return GraphColor.Orange _
                                                                                                    Else Return GraphColor.Green

    End Function

    Public Shared Function RenvoieCouleurPMS(donneesEnCours As DonneesCalcul, codeProduction As Integer, typeGraphe As GraphType) As GraphColor

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        Dim nbDecimales As Integer = RenvoieArrondi(typeGraphe)
        Dim besoins As Single
        ' With Icownic the requirement is MAEffFixe, otherwise PMSFixe, both rounded to the PMS
        ' decimal count (0). Apports always come from the PMS field.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then besoins = Math.Round(donneesEnCours.Besoins.SystemeProteique.MAEffFixe, nbDecimales) _
                                     Else besoins = Math.Round(donneesEnCours.Besoins.SystemeProteique.PMSFixe, nbDecimales)
        Dim apports As Single = RenvoieValeurArrondi(donneesEnCours.Apports, typeGraphe)

        Dim plageValeur As Single = RenvoieTolerancePourcentage(typeGraphe)

        ' BEJB and BEBR use absolute margins rather than ratios. With besoins 200, apports 140 is
        ' red (200 > 190), 180 is orange (200 > 195) and 190 is green.
        If {CodesProductions.BEJB, CodesProductions.BEBR}.Contains(codeProduction) Then
            If besoins > apports + 50 Then Return GraphColor.Red Else If besoins > apports + 15 Then Return GraphColor.Orange _
                                                                                   Else Return GraphColor.Green
        ElseIf {CodesProductions.CLDL, CodesProductions.CLFL, CodesProductions.CLLL, CodesProductions.CLML,
                CodesProductions.CLTarie}.Contains(codeProduction) Then
            ' The CL productions also flag excess. With besoins 100, apports 85 is red, 93 is
            ' orange for shortfall, 108 or more is orange for surplus, and 95 to just under 108 is
            ' green.
            If besoins * 0.9 > apports Then Return GraphColor.Red Else If besoins * 0.95 > apports Or
                                                                          1.08 * besoins <= apports Then Return GraphColor.Orange _
                                                                                                    Else Return GraphColor.Green
        Else
            ' Other productions use the tolerance rule of RenvoieCouleurSimple with the PMS
            ' fraction 0.04.
            If besoins > apports * (1 + plageValeur) Then Return GraphColor.Red Else If besoins > apports Then Return GraphColor.Orange _
                                                                                       Else Return GraphColor.Green
        End If

    End Function

    Public Shared Function RenvoieCouleurP(donneesEnCours As DonneesCalcul, corrections As CorrectionsCalcul, codeProduction As Integer,
                                    equationsOligo As List(Of EquationBesoinOligo), typeGraphe As GraphType) As GraphColor

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        ' Computed outside the Try, so a failure while reading these values propagates to the
        ' caller, and the values stay available to the fallback in the Catch.
        Dim besoins = CSng(RenvoieValeurArrondi(donneesEnCours.Besoins, typeGraphe))
        Dim apports = CSng(RenvoieValeurArrondi(donneesEnCours.Apports, typeGraphe))

        Dim tolerance As Single = RenvoieTolerancePourcentage(typeGraphe)

        Try
            ' For VL productions under Icownic the ratio rule below always returns, so equations
            ' are never considered.
            If {CodesProductions.VLDL, CodesProductions.VLML, CodesProductions.VLFL}.Contains(codeProduction) _
                      And GestionInterfaces.ApplicationJalveLio.Icownic Then
                ' Red when besoins exceed apports by more than 4% or apports exceed 1.4 times
                ' besoins; orange for any shortfall or for a surplus over 1.2 times. With besoins
                ' 100, apports 95 or 150 is red, 98 or 130 is orange, and 110 is green.
                If besoins > apports * (1 + tolerance) Or besoins * 1.4 < apports Then Return GraphColor.Red Else If besoins > apports Or
                                                                                                          besoins * 1.2 < apports _
                                                                                                          Then Return GraphColor.Orange _
                                                                                                          Else Return GraphColor.Green
            End If
            ' When CristalSystem is set, the colour comes from equation-derived bounds instead of
            ' the besoins/apports ratio.
            If corrections.CristalSystem Then
                Dim listeMinMax As New List(Of Single)

                ' Keeps the equations of type 3 for this production and nutrient code 31. If the
                ' list itself is Nothing, the query throws and the Catch applies the ratio rule.
                Dim equationsFiltrees = (From eq In equationsOligo
                                         Where eq.Code_type_equation = 3 And eq.Code_production = codeProduction _
                                               And eq.Code_nutriment = 31
                                         Select eq).ToList

                ' Fills listeMinMax so that index i holds the evaluated bound of satisfaction
                ' state i+1. SingleOrDefault throws if a state has more than one equation, which
                ' is caught below, and a missing state contributes 0.
                For indexEtat As Integer = 1 To 6
                    Dim choix As String = (From liste In equationsFiltrees
                                           Where liste.Code_etat_satisfaction = indexEtat
                                           Select liste.Equation).SingleOrDefault
                    If Not IsNothing(choix) Then
                        listeMinMax.Add(VariableEquationViewModel.EvalueEquation(choix,
                                                                                 donneesEnCours.VariableEquationViewModel.ListeVariablesP))
                    Else
                        listeMinMax.Add(0)
                    End If

                Next

                ' Compares apports against states 2 to 5 (indexes 1 to 4). Below state 2 or above
                ' state 5 is red, between states 3 and 4 inclusive is green, and the remaining
                ' bands are orange. With bounds 80, 90, 110 and 120, apports 85 is orange, 100 is
                ' green and 125 is red. A missing state 5 gives an upper bound of 0, so any
                ' positive apports is red.
                If apports < listeMinMax(1) Or apports > listeMinMax(4) Then Return GraphColor.Red Else If apports <= listeMinMax(3) And
                                                                                                        apports >= listeMinMax(2) _
                                                                                                        Then Return GraphColor.Green _
                                                                                                        Else Return GraphColor.Orange
            Else
                ' Without CristalSystem, the same ratio rule as the Icownic case decides.
                If besoins > apports * (1 + tolerance) Or besoins * 1.4 < apports Then Return GraphColor.Red Else If besoins > apports Or
                                                                                                          besoins * 1.2 < apports _
                                                                                                          Then Return GraphColor.Orange _
                                                                                                          Else Return GraphColor.Green
            End If
        Catch ex As Exception
            ' Any exception from the equation path, such as a duplicate state, a Nothing list or a
            ' throwing evaluation, is logged, and the ratio rule decides instead.
            Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            If besoins > apports * (1 + tolerance) Or besoins * 1.4 < apports Then Return GraphColor.Red Else If besoins > apports Or
                                                                                                      besoins * 1.2 < apports _
                                                                                                          Then Return GraphColor.Orange _
                                                                                                          Else Return GraphColor.Green
        End Try

    End Function

    ''' <summary>
    ''' Mirrors RenvoieCouleurP with nutrient code 33 and the Ca variables, but its ratio rule has
    ''' no surplus limit.
    ''' </summary>
    Public Shared Function RenvoieCouleurCa(donneesEnCours As DonneesCalcul, corrections As CorrectionsCalcul, codeProduction As Integer, equationsOligo As List(Of EquationBesoinOligo), typeGraphe As GraphType) As GraphColor
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        Dim besoins = CSng(RenvoieValeurArrondi(donneesEnCours.Besoins, typeGraphe))
        Dim apports = CSng(RenvoieValeurArrondi(donneesEnCours.Apports, typeGraphe))

        Dim tolerance As Single = RenvoieTolerancePourcentage(typeGraphe)

        Try
            If {CodesProductions.VLDL, CodesProductions.VLML, CodesProductions.VLFL}.Contains(codeProduction) _
                      And GestionInterfaces.ApplicationJalveLio.Icownic Then
                ' Only shortfall counts here, with the Ca tolerance 0.15. With besoins 100,
                ' apports 85 is red (85 × 1.15 = 97.75 is exceeded), 90 is orange (103.5 is not
                ' exceeded), and 100 or more is green.
                If besoins > apports * (1 + tolerance) Then Return GraphColor.Red Else If besoins > apports Then Return GraphColor.Orange _
                                                                                   Else Return GraphColor.Green
            End If
            If corrections.CristalSystem Then
                Dim listeMinMax As New List(Of Single)

                Dim equationsFiltrees = (From eq In equationsOligo
                                         Where eq.Code_type_equation = 3 And eq.Code_production = codeProduction _
                                               And eq.Code_nutriment = 33
                                         Select eq).ToList

                For indexEtat As Integer = 1 To 6
                    Dim choix As String = (From liste In equationsFiltrees
                                           Where liste.Code_etat_satisfaction = indexEtat
                                           Select liste.Equation).SingleOrDefault
                    If Not IsNothing(choix) Then
                        listeMinMax.Add(VariableEquationViewModel.EvalueEquation(choix,
                                                                                 donneesEnCours.VariableEquationViewModel.ListeVariablesCa))
                    Else
                        listeMinMax.Add(0)
                    End If

                Next

                ' Same banding on states 2 to 5 as for P, with bounds evaluated from
                ' ListeVariablesCa.
                If apports < listeMinMax(1) Or apports > listeMinMax(4) Then Return GraphColor.Red Else If apports <= listeMinMax(3) And
                                                                                                        apports >= listeMinMax(2) _
                                                                                                        Then Return GraphColor.Green _
                                                                                                        Else Return GraphColor.Orange
            Else
                If besoins > apports * (1 + tolerance) Then Return GraphColor.Red Else If besoins > apports Then Return _
                                                           GraphColor.Orange Else Return GraphColor.Green
            End If
        Catch ex As Exception
            ' On an exception, the shortfall-only tolerance rule decides.
            Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            If besoins > apports * (1 + tolerance) Then Return GraphColor.Red Else If besoins > apports Then Return _
                                                       GraphColor.Orange Else Return GraphColor.Green
        End Try

    End Function

    Public Shared Function RenvoieCouleurLysdi(donneesEnCours As DonneesCalcul, typeGraphe As GraphType) As GraphColor

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        Try
            ' Both values are rounded with 0 decimals because RenvoieArrondi's 0.05 becomes 0 in
            ' RenvoieValeurArrondi's Integer. An exception here is logged and yields green.
            Dim besoins = CSng(RenvoieValeurArrondi(donneesEnCours.Besoins, typeGraphe))
            Dim apports = CSng(RenvoieValeurArrondi(donneesEnCours.Apports, typeGraphe))

            ' Red when the rounded apports fall below 90% of besoins.
            If besoins * 0.9 > apports Then Return GraphColor.Red

            ' This test uses the unrounded Apports.Lysdi, so with besoins 100 and apports 99.6
            ' (rounded to 100) the result is orange, not green.
            If besoins > donneesEnCours.Apports.Lysdi Then Return GraphColor.Orange _
                                                      Else Return GraphColor.Green

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            Return GraphColor.Green
        End Try

    End Function

    Public Shared Function RenvoieCouleurMetdi(donneesEnCours As DonneesCalcul, typeGraphe As GraphType) As GraphColor

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim besoins = CSng(RenvoieValeurArrondi(donneesEnCours.Besoins, typeGraphe))
            Dim apports = CSng(RenvoieValeurArrondi(donneesEnCours.Apports, typeGraphe))

            ' Same 90% red threshold as Lysdi, but the orange test uses the rounded apports. With
            ' besoins 100, apports 89 is red, 95 is orange and 100 is green.
            If besoins * 0.9 > apports Then Return GraphColor.Red Else If besoins > apports Then Return _
                                                                                   GraphColor.Orange _
                                                                                   Else Return GraphColor.Green

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            ' Errors are logged and shown as green, as in RenvoieCouleurLysdi.
            Return GraphColor.Green
        End Try

    End Function
End Class
