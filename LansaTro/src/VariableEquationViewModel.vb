''' <summary>
''' The variables the equations of one calculation step are evaluated with: those of the phosphorus
''' and calcium requirement equations, of the indicator limits and of the Cristal System curves.
''' </summary>
Public Class VariableEquationViewModel
    Implements ICloneable

    Public Property ListeVariablesP As New VariablesCalcul
    Public Property ListeVariablesCa As New VariablesCalcul
    Public Property ListeVariablesIndicateurs As New VariablesCalcul
    Public Property ListeVariablesNutrimentCristal As New VariablesCalcul

    ''' <summary>The value of an equation for these variables (GestionEquations.Evalue).</summary>
    Public Shared Function EvalueEquation(equation As String, variables As VariablesCalcul) As Single
        Return GestionEquations.Evalue(equation, variables)
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
