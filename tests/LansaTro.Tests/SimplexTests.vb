Imports Xunit
Imports LansaTro.SimplexMethod

Namespace Tests
    Public Class SimplexTests

        ''' <summary>The cheapest blend of two raw materials at 2 and 3 holding at least 0.3 of a nutrient.</summary>
        <Fact>
        Public Sub MelangeAuMoindreCout()
            ' Minimise 2x+3y with 0.1x+0.5y ≥ 0.3 and x+y = 1: the cheaper x rises until the
            ' nutrient bound binds, and 0.1x+0.5(1−x) = 0.3 gives x = 0.5, y = 0.5, cost 2.5.
            Dim contraintes = {New Constraint({0.1, 0.5}, 0.3, ">="), New Constraint({1.0, 1.0}, 1, "=")}
            ' False asks for a minimum here: a maximum would give y = 1.
            Dim resultat = New Simplex(New OptimizationFunction({2.0, 3.0}, 0, False), contraintes).GetResult()
            Assert.Equal(SimplexResult.Found, resultat.Item2)
            ' The last element of Item1 holds the variable values in coeffs, compared to six
            ' decimal places.
            Assert.Equal(0.5, resultat.Item1.Last.coeffs(0), 6)
            Assert.Equal(0.5, resultat.Item1.Last.coeffs(1), 6)
        End Sub

        <Fact>
        Public Sub MaximumSousPlafonds()
            ' Maximise x+y under x+2y ≤ 4 and 3x+y ≤ 6: both bind at the optimum, so x = 1.6, y =
            ' 1.2 and x+y = 2.8, against 2 at either axis corner.
            Dim contraintes = {New Constraint({1.0, 2.0}, 4, "<="), New Constraint({3.0, 1.0}, 6, "<=")}
            Dim resultat = New Simplex(New OptimizationFunction({1.0, 1.0}, 0, True), contraintes).GetResult()
            Assert.Equal(SimplexResult.Found, resultat.Item2)
            Assert.Equal(1.6, resultat.Item1.Last.coeffs(0), 6)
            Assert.Equal(1.2, resultat.Item1.Last.coeffs(1), 6)
        End Sub

        <Fact>
        Public Sub ContraintesIncompatibles()
            ' With non-negative variables, x ≥ 2 cannot meet x+y = 1, and such input is expected
            ' to end as NotYetFound rather than Found.
            Dim contraintes = {New Constraint({1.0, 0.0}, 2, ">="), New Constraint({1.0, 1.0}, 1, "=")}
            Assert.Equal(SimplexResult.NotYetFound, New Simplex(New OptimizationFunction({1.0, 1.0}, 0, False), contraintes).GetResult().Item2)
        End Sub

        <Fact>
        Public Sub SansBorne()
            ' x can grow without limit as long as y grows with it, so maximising x is Unbounded.
            Dim contraintes = {New Constraint({1.0, -1.0}, 1, "<=")}
            Assert.Equal(SimplexResult.Unbounded, New Simplex(New OptimizationFunction({1.0, 0.0}, 0, True), contraintes).GetResult().Item2)
        End Sub

        <Fact>
        Public Sub SecondMembreNegatifRetourne()
            ' -x <= -2 is x >= 2.
            Dim contraintes = {New Constraint({-1.0}, -2, "<=")}
            ' Minimising x ends on that bound, so the solver must reach x = 2 from a negative
            ' right-hand side.
            Dim resultat = New Simplex(New OptimizationFunction({1.0}, 0, False), contraintes).GetResult()
            Assert.Equal(SimplexResult.Found, resultat.Item2)
            Assert.Equal(2.0, resultat.Item1.Last.coeffs(0), 6)
        End Sub
    End Class
End Namespace
