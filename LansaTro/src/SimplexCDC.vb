' Finds the cheapest mix of raw materials that meets a specification's nutrient limits, by
' building a linear program and solving it with the simplex solver. Each material is one variable,
' its share of the mix; the objective adds price per kg times share. Each nutrient with a positive
' minimum adds a greater-or-equal row and each with a maximum adds a less-or-equal row, whose
' coefficients are the materials' values for that nutrient, and a final row forces the shares to
' sum to 1. When a solution is found, each material's Coeff is set from the solver's last
' snapshot.
Imports LansaTro.SimplexMethod

''' <summary>
''' Solver result is written straight into the ProduitRegional objects passed in, and the same list
''' is returned.
''' </summary>
Public Class SimplexCDC

    ''' <summary>
    ''' Permet de lancer le calcul à simplex
    ''' </summary>
    ''' <param name="listeMP">Liste des matière première avec leur prix</param>
    ''' <param name="CDCACalculer">Le cdc à calculer avec sa liste de critère</param>
    ''' <returns>La liste des MP avec les coeff cacluler</returns>
    Public Shared Function LancerCalcul(ByVal listeMP As List(Of ProduitRegional), ByVal CDCACalculer As EvremexCDCCommun, ByVal posologieAjuste As Single) As List(Of ProduitRegional)
        Dim listeRestiction As List(Of Integer) = New List(Of Integer)
        Dim nbCritere As Integer = 0
        ' Starts at 1 to reserve the slot of the final sum-to-one row; this count must match the
        ' rows added in the second loop exactly, or the array index overruns.
        Dim nbRestiction As Integer = 1

        For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
            If Not IsNothing(nutriment.MiniCorrigeParPosologie) Or (Not IsNothing(nutriment.MaxiCorrigeParPosologie)) Then

                ' A minimum of zero or less adds no row, and the second loop applies the same
                ' test, so both counts stay aligned.
                If Not IsNothing(nutriment.MiniCorrigeParPosologie) AndAlso nutriment.MiniCorrigeParPosologie > 0 Then
                    nbRestiction += 1
                End If

                If Not IsNothing(nutriment.MaxiCorrigeParPosologie) Then
                    nbRestiction += 1
                End If

                listeRestiction.Add(nutriment.Code_nutriment)
            End If
        Next

        For Each mp As ProduitRegional In listeMP
            ' Ends equal to listeMP.Count; it sizes the sum row and the cost vector.
            nbCritere += 1
        Next

        'on ajoute 1 pour la derniere contrainte qui est automatique
        Dim listeConstraints(nbRestiction - 1) As Constraint
        ' Next free slot in listeConstraints, shared by minimum, maximum and final rows.
        Dim i As Integer = 0

        ' dernière équation : x1 + x2 + ... = ... = 1
        Dim temp(nbCritere - 1) As Double
        For j As Integer = 0 To listeMP.Count - 1
            temp(j) = 1
        Next

        For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
            If Not IsNothing(nutriment.MiniCorrigeParPosologie) Or (Not IsNothing(nutriment.MaxiCorrigeParPosologie)) Then
                ' One coefficient per material in listeMP order; a material that lacks this
                ' nutrient keeps 0 there. If a material lists the nutrient twice, the last value
                ' wins.
                Dim tempArray As Double() = New Double(listeMP.Count - 1) {}
                Dim ok As Integer = 0

                For Each mp As ProduitRegional In listeMP

                    For Each nutrimentMp As NutrimentProduitRegional In mp.ListeNutriments
                        If nutrimentMp.Code_nutriment = nutriment.Code_nutriment Then
                            tempArray(ok) = nutrimentMp.Valeur
                        End If
                    Next
                    ok += 1
                Next

                '' "truc" au moins "machin", s'il y en a une 
                If Not IsNothing(nutriment.MiniCorrigeParPosologie) AndAlso nutriment.MiniCorrigeParPosologie > 0 Then
                    ' Example: a minimum of 2 and materials holding 10 and 0 give the row 10·x1 +
                    ' 0·x2 >= 2; a maximum then reuses the same array for its <= row.
                    listeConstraints(i) = New Constraint(tempArray, nutriment.MiniCorrigeParPosologie, ">=")
                    i += 1
                End If

                ' "truc" au plus "machin"
                If Not IsNothing(nutriment.MaxiCorrigeParPosologie) Then
                    listeConstraints(i) = New Constraint(tempArray, nutriment.MaxiCorrigeParPosologie, "<=")
                    i += 1
                End If
            End If
        Next

        ' With three materials this is x1 + x2 + x3 = 1, so the coefficients come out as
        ' proportions of one kg.
        listeConstraints(i) = New Constraint(temp, 1, "=")

        ' fonction à optimiser
        Dim c(nbCritere - 1) As Double
        Dim j2 As Integer = 0
        For Each mp As ProduitRegional In listeMP
            ' The cost vector follows listeMP order, the same column order as every constraint
            ' row.
            c(j2) = mp.Prix_kg
            j2 += 1
        Next

        ' Constant 0 and isExtrMax False make the objective the plain cost of one kg of mix.
        Dim objectiveFunction As OptimizationFunction = New OptimizationFunction(c, 0, False)

        Dim calculSimplex As Simplex = New Simplex(objectiveFunction, listeConstraints)

        Dim result As Tuple(Of List(Of SimplexSnap), SimplexResult) = calculSimplex.GetResult()
        Dim prix As Single = 0
        ' Any status other than Found returns Nothing and leaves every Coeff as it was.
        If result.Item2 <> SimplexResult.Found Then
            Return Nothing
        End If
        For i3 As Integer = 0 To listeMP.Count - 1
            ' The last snapshot holds the final coefficients; index i3 is the material's column.
            listeMP(i3).Coeff = result.Item1.Last.coeffs(i3)
            prix += listeMP(i3).Prix_kg * listeMP(i3).Coeff
        Next

        Return listeMP
    End Function
End Class
