' Derives figures for the current epuisette from its parameter list, where each value is found by
' its numeric Code_parametre with SingleOrDefault and read through Val. RenvoieEfficacite combines
' parameters 14, 15 and 16 with a formula chosen by the workshop code and divides by a matter
' total. That total comes either from the ration, in which case it is written back into parameter
' 30, or from parameter 30 itself. RenvoiePoids, RenvoieGMQ and RenvoieCodeNiveauComplementation
' derive a weight ratio, a daily gain and a level from other codes. Every method logs its own name
' first.
Partial Public Class EpuisetteViewModel



#Region "Méthodes propres"


    ''' <summary>
    ''' Returns 0 when any of parameters 14, 15 or 16 is missing or zero, or when the matter total
    ''' is not positive. Otherwise it returns bona / (selAB + 0.88 * selNAB). Example: workshop 4
    ''' with values 10, 20 and 30 gives bona = 10 * (0.142 + 0.129 + 0.2224) = 4.934. With 10 of
    ''' visible matter, the result is 0.4934.
    ''' </summary>
    Public Function RenvoieEfficacite(ByVal ration As List(Of QuantiteProduitEpuisette)) As Single

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim efficacite As Single
        Dim matiere As Single
        Dim bona As Single
        Dim selAB As Single
        Dim selNAB As Single

        selAB = 0
        selNAB = 0

        ' SingleOrDefault yields Nothing for a missing code, which leaves the matching percentage
        ' at 0.
        Dim fraisPerlees As ParametreEpuisette = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 14 Select par).SingleOrDefault
        Dim frais100 As ParametreEpuisette = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 15 Select par).SingleOrDefault
        Dim frais200 As ParametreEpuisette = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 16 Select par).SingleOrDefault

        Dim pcFraisPPerlees As Single
        Dim pcFrais100 As Single
        Dim pcFrais200 As Single

        If Not IsNothing(fraisPerlees) Then pcFraisPPerlees = Val(fraisPerlees.Valeur)
        If Not IsNothing(frais100) Then pcFrais100 = Val(frais100.Valeur)
        If Not IsNothing(frais200) Then pcFrais200 = Val(frais200.Valeur)

        ' For any workshop code other than 1, 4 or 5, bona stays 0, so the efficiency is 0.
        Select Case EpuisetteEnCours.TypeEpuisettes.Code_atelier

            Case 1
                bona = 0.3246 * pcFraisPPerlees + 12.86 * pcFrais100 * pcFraisPPerlees / 1000 + 7.04 * pcFrais200 * pcFraisPPerlees / 1000

            Case 4

                bona = pcFraisPPerlees * (0.0071 * pcFrais100 + 0.0043 * pcFrais200 + 0.2224)

            Case 5

                ' Values 35 and 31 are reference points: with parameter 15 at 35 and parameter 16
                ' at 31, bona equals parameter 14 exactly.
                bona = pcFraisPPerlees * (0.4 + 0.0055 * (pcFrais100 - 35) + 0.0033 * (pcFrais200 - 31)) / 0.4

        End Select

        Dim matSelParam As ParametreEpuisette

        ' With a calculation in progress, matter is summed from the ration and pushed into
        ' parameter 30, which is then disabled. Otherwise parameter 30 is read and counted
        ' entirely as visible matter.
        If CalculEnCours.Code_calcul > 0 Then
            selAB = 0
            If Not IsNothing(ration) Then

                For Each qPEptitEpui In ration
                    If qPEptitEpui.Etat.Visible Then
                        selAB = selAB + Val(qPEptitEpui.Quantite_ms)
                    Else
                        ' Hidden products are weighted by 0.88 in the divisor below.
                        selNAB = selNAB + Val(qPEptitEpui.Quantite_ms)
                    End If
                Next

            End If


            matiere = selAB + selNAB

            matSelParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 30 Select par).SingleOrDefault
            If Not IsNothing(matSelParam) Then

                matSelParam.EstEnabled = False
                matSelParam.Valeur = matiere


            End If
        Else

            matSelParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 30 Select par).SingleOrDefault
            If Not IsNothing(matSelParam) Then

                matiere = Val(matSelParam.Valeur)


            End If
            selAB = matiere
            selNAB = 0

        End If


        ' Or evaluates all three tests, and any zero forces 0.
        If pcFraisPPerlees = 0 Or pcFrais100 = 0 Or pcFrais200 = 0 Then
            efficacite = 0
        Else
            If matiere > 0 Then

                ' Example: selAB 8 and selNAB 5 give a divisor of 8 + 4.4 = 12.4.
                efficacite = bona / (selAB + selNAB * 0.88)

            Else
                efficacite = 0

            End If

        End If

        Return efficacite

    End Function

    ''' <summary>
    ''' formule du rendement : rend(%)=poidséchant / poidsentrant
    ''' </summary>
    ''' <returns>rend</returns>

    Public Function RenvoiePoids() As Single
        ' Solves for whichever of parameters 18, 7 or 8 has the code held in CodePoidsCalcule,
        ' using the other two. Example: if it is 7, values 500 and 90 give 500 * 90 / 100 = 450.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim poidsEntrant As ParametreEpuisette
        Dim poidsRidea As ParametreEpuisette
        Dim poidsSecheant As ParametreEpuisette

        poidsEntrant = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 18 Select par).SingleOrDefault
        poidsRidea = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 7 Select par).SingleOrDefault
        poidsSecheant = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 8 Select par).SingleOrDefault

        'recup résultat calculé

        If Me.CodePoidsCalcule = poidsEntrant.Code_parametre Then
            If Val(poidsSecheant.Valeur) = 0 Then
                Return 0
            Else
                Return Val(poidsRidea.Valeur) / Val(poidsSecheant.Valeur) * 100
            End If

        ElseIf Me.CodePoidsCalcule = poidsRidea.Code_parametre Then
            Return Val(poidsEntrant.Valeur) * Val(poidsSecheant.Valeur) / 100
        ElseIf Me.CodePoidsCalcule = poidsSecheant.Code_parametre Then
            If Val(poidsEntrant.Valeur) <> 0 Then
                ' A ratio above 1 returns 0 instead of a value over 100. For example, 400 / 500
                ' gives 80.
                If Val(poidsRidea.Valeur) / Val(poidsEntrant.Valeur) > 1 Then
                    Return 0
                Else
                    Return Val(poidsRidea.Valeur) / Val(poidsEntrant.Valeur) * 100
                End If
            Else
                Return 0
            End If
        Else : Return 0
        End If

    End Function


    Public Function RenvoieGMQ() As Long
        ' Computes (parameter 18 − parameter 6) / parameter 21 * 1000, converted to Long. Example:
        ' 520, 500 and 40 give 500. A non-positive duration returns 0.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim poidsRidea As ParametreEpuisette
        Dim poidsEntrant As ParametreEpuisette
        Dim duree As ParametreEpuisette

        poidsRidea = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 6 Select par).SingleOrDefault
        poidsEntrant = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 18 Select par).SingleOrDefault
        duree = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 21 Select par).SingleOrDefault

        If Val(duree.Valeur) > 0 Then
            Return (Val(poidsEntrant.Valeur) - Val(poidsRidea.Valeur)) / Val(duree.Valeur) * 1000
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Formule de Complementation : COMP = (FRAIS > 0) ? max(1, 1 + (FRAIS - 20)/2.5) : NIVEAU
    ''' </summary>
    ''' <returns>comp</returns>
    Private Function RenvoieCodeNiveauComplementation() As Single
        ' Maps parameter 14 to level (value − 20) / 2.5 + 1, clamped to at least 1. For example,
        ' 27.5 gives 4 and 15 gives 1. A value of 0 or less falls back to the calculation's
        ' Code_niveau.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim fraisPerlees As ParametreEpuisette = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 14 Select par).SingleOrDefault
        Dim niveauCalcule As Single, comp As Integer

        If IsNothing(fraisPerlees) Then
            Return 0
        Else
            If fraisPerlees.Valeur > 0 Then
                niveauCalcule = fraisPerlees.Valeur
                niveauCalcule = ((niveauCalcule - 20) / 2.5) + 1
                ' CInt rounds halves to even, so 1.5 becomes 2 and 2.5 also becomes 2.
                comp = CInt(niveauCalcule)
                If comp < 1 Then comp = 1
            Else
                Return CalculEnCours.Code_niveau
            End If
            Return comp
        End If
    End Function

#End Region

End Class
