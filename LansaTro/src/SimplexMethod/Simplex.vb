Namespace SimplexMethod
    ''' <summary>
    ''' The values of the problem's variables at one step of the solving.
    ''' </summary>
    Public Class SimplexSnap
        Public coeffs As Double()

        Public Sub New(ByVal coeffs As Double())
            Me.coeffs = coeffs
        End Sub
    End Class

    ''' <summary>
    ''' Solves a linear program (the function to optimise under the constraints, every variable
    ''' non-negative) by the two-phase simplex method: phase 1 finds a point meeting every
    ''' constraint, phase 2 optimises from there. Bland's rule picks the pivots, so the method
    ''' cannot cycle. GetResult gives the values of the variables at each step, the last being the
    ''' answer, and Found, Unbounded, or NotYetFound when no point meets the constraints.
    ''' </summary>
    Public Class Simplex
        Private Const EPSILON As Double = 0.000000001
        Private Const ITERATIONS_MAX As Integer = 10000

        Private ReadOnly _fonction As OptimizationFunction
        Private ReadOnly _contraintes As Constraint()
        Private _tableau As Double(,)
        Private _base As Integer()
        Private _nbVariables, _nbLignes, _nbColonnes, _premiereArtificielle As Integer
        Private ReadOnly _etapes As New List(Of SimplexSnap)

        Public Sub New(ByVal fonction As OptimizationFunction, ByVal contraintes As Constraint())
            _fonction = fonction
            _contraintes = contraintes
        End Sub

        Public Function GetResult() As Tuple(Of List(Of SimplexSnap), SimplexResult)
            _etapes.Clear()
            ConstruireTableau()
            _etapes.Add(New SimplexSnap(ValeursVariables()))

            ' Phase 1: the artificial variables are driven to zero.
            Dim coutsPhase1(_nbColonnes - 1) As Double
            For j As Integer = _premiereArtificielle To _nbColonnes - 1
                coutsPhase1(j) = -1
            Next
            Dim resultat As SimplexResult = Optimiser(coutsPhase1, _nbColonnes)
            If resultat <> SimplexResult.Found OrElse SommeArtificielles() > 0.000001 Then
                Return Tuple.Create(_etapes, SimplexResult.NotYetFound)
            End If
            SortirArtificiellesDeLaBase()

            ' Phase 2: the function itself, maximised (a minimum is the maximum of its opposite).
            Dim coutsPhase2(_nbColonnes - 1) As Double
            For j As Integer = 0 To _nbVariables - 1
                coutsPhase2(j) = If(_fonction.isExtrMax, _fonction.variables(j), -_fonction.variables(j))
            Next
            resultat = Optimiser(coutsPhase2, _premiereArtificielle)
            _etapes.Add(New SimplexSnap(ValeursVariables()))
            Return Tuple.Create(_etapes, resultat)
        End Function

        ''' <summary>
        ''' One row per constraint, its right-hand side made non-negative; a slack column per
        ''' inequality (+1 for "&lt;=", -1 for "&gt;="), then an artificial column for each row
        ''' that has no slack of its own to start the base with.
        ''' </summary>
        Private Sub ConstruireTableau()
            _nbVariables = _fonction.variables.Length
            _nbLignes = _contraintes.Length
            Dim signes(_nbLignes - 1) As String
            Dim coefficients(_nbLignes - 1)() As Double
            Dim secondMembres(_nbLignes - 1) As Double
            For i As Integer = 0 To _nbLignes - 1
                Dim c As Constraint = _contraintes(i)
                Dim facteur As Double = If(c.b < 0, -1.0, 1.0)
                coefficients(i) = (From v In c.variables Select v * facteur).ToArray
                secondMembres(i) = c.b * facteur
                signes(i) = c.sign
                If facteur < 0 AndAlso c.sign <> "=" Then signes(i) = If(c.sign = "<=", ">=", "<=")
            Next

            Dim nbEcarts As Integer = signes.Count(Function(s) s <> "=")
            Dim nbArtificielles As Integer = signes.Count(Function(s) s <> "<=")
            _premiereArtificielle = _nbVariables + nbEcarts
            _nbColonnes = _premiereArtificielle + nbArtificielles
            ReDim _tableau(_nbLignes - 1, _nbColonnes)
            ReDim _base(_nbLignes - 1)

            Dim ecart As Integer = _nbVariables
            Dim artificielle As Integer = _premiereArtificielle
            For i As Integer = 0 To _nbLignes - 1
                For j As Integer = 0 To _nbVariables - 1
                    _tableau(i, j) = coefficients(i)(j)
                Next
                _tableau(i, _nbColonnes) = secondMembres(i)
                Select Case signes(i)
                    Case "<="
                        _tableau(i, ecart) = 1
                        _base(i) = ecart
                        ecart += 1
                    Case ">="
                        _tableau(i, ecart) = -1
                        ecart += 1
                        _tableau(i, artificielle) = 1
                        _base(i) = artificielle
                        artificielle += 1
                    Case Else
                        _tableau(i, artificielle) = 1
                        _base(i) = artificielle
                        artificielle += 1
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Maximises couts over the tableau, taking entering columns among the first
        ''' nbColonnesEntrantes only.
        ''' </summary>
        Private Function Optimiser(ByVal couts As Double(), ByVal nbColonnesEntrantes As Integer) As SimplexResult
            For iteration As Integer = 1 To ITERATIONS_MAX
                Dim entrante As Integer = -1
                For j As Integer = 0 To nbColonnesEntrantes - 1
                    Dim coutReduit As Double = couts(j)
                    For i As Integer = 0 To _nbLignes - 1
                        coutReduit -= couts(_base(i)) * _tableau(i, j)
                    Next
                    If coutReduit > EPSILON Then
                        entrante = j
                        Exit For
                    End If
                Next
                If entrante < 0 Then Return SimplexResult.Found

                Dim sortante As Integer = -1
                Dim meilleurRapport As Double = Double.MaxValue
                For i As Integer = 0 To _nbLignes - 1
                    If _tableau(i, entrante) > EPSILON Then
                        Dim rapport As Double = _tableau(i, _nbColonnes) / _tableau(i, entrante)
                        If rapport < meilleurRapport - EPSILON OrElse (Math.Abs(rapport - meilleurRapport) <= EPSILON AndAlso _base(i) < _base(sortante)) Then
                            meilleurRapport = rapport
                            sortante = i
                        End If
                    End If
                Next
                If sortante < 0 Then Return SimplexResult.Unbounded

                Pivoter(sortante, entrante)
                _etapes.Add(New SimplexSnap(ValeursVariables()))
            Next
            Return SimplexResult.NotYetFound
        End Function

        Private Sub Pivoter(ByVal ligne As Integer, ByVal colonne As Integer)
            Dim pivot As Double = _tableau(ligne, colonne)
            For j As Integer = 0 To _nbColonnes
                _tableau(ligne, j) /= pivot
            Next
            For i As Integer = 0 To _nbLignes - 1
                If i <> ligne Then
                    Dim facteur As Double = _tableau(i, colonne)
                    If facteur <> 0 Then
                        For j As Integer = 0 To _nbColonnes
                            _tableau(i, j) -= facteur * _tableau(ligne, j)
                        Next
                    End If
                End If
            Next
            _base(ligne) = colonne
        End Sub

        ''' <summary>
        ''' An artificial variable left in the base at zero is swapped for any other column of its
        ''' row; a row with none is redundant and keeps it, at zero, for good.
        ''' </summary>
        Private Sub SortirArtificiellesDeLaBase()
            For i As Integer = 0 To _nbLignes - 1
                If _base(i) >= _premiereArtificielle Then
                    For j As Integer = 0 To _premiereArtificielle - 1
                        If Math.Abs(_tableau(i, j)) > EPSILON Then
                            Pivoter(i, j)
                            Exit For
                        End If
                    Next
                End If
            Next
        End Sub

        Private Function SommeArtificielles() As Double
            Dim somme As Double = 0
            For i As Integer = 0 To _nbLignes - 1
                If _base(i) >= _premiereArtificielle Then somme += _tableau(i, _nbColonnes)
            Next
            Return somme
        End Function

        Private Function ValeursVariables() As Double()
            Dim valeurs(_nbVariables - 1) As Double
            For i As Integer = 0 To _nbLignes - 1
                If _base(i) < _nbVariables Then valeurs(_base(i)) = _tableau(i, _nbColonnes)
            Next
            Return valeurs
        End Function
    End Class
End Namespace
