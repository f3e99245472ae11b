' Holds the data types the simplex solver takes and returns: a single constraint row, the
' objective function, a matrix form of the whole problem, and a pair of indices with a result
' status. All fields are public and the constructors only store their arguments, so arrays are
' kept by reference rather than copied.
Namespace SimplexMethod
    Public Class Constraint
        Public variables As Double()
        Public b As Double
        Public sign As String

        Public Sub New(variables As Double(), b As Double, sign As String)
            ' Only "=", "<=" and ">=" are accepted; any other sign, including Nothing, throws
            ' ArgumentException before a field is set.
            If (Object.Equals(sign, "=") OrElse Object.Equals(sign, "<=")) OrElse Object.Equals(sign, ">=") Then
                ' Stored by reference, so a caller changing the array later also changes this row;
                ' SimplexCDC shares one array between a nutrient's minimum and maximum rows.
                Me.variables = variables
                Me.b = b
                Me.sign = sign
            Else
                Throw New ArgumentException("Wrong sign")
            End If
        End Sub
    End Class

    Public Class OptimizationFunction
        Public variables As Double()
        ''' <summary>
        ''' Constant term of the objective; SimplexCDC passes 0 together with isExtrMax False.
        ''' </summary>
        Public c As Double
        Public isExtrMax As Boolean

        Public Sub New(variables As Double(), c As Double, isExtrMax As Boolean)
            Me.variables = variables
            Me.c = c
            Me.isExtrMax = isExtrMax
        End Sub
    End Class

    Public Class Problem
        ''' <summary>
        ''' Jagged array with one row per constraint, with signs holding one entry per row in the
        ''' same order.
        ''' </summary>
        Public consMatrx As Double()()
        Public signs As String()
        Public freeVars As Double()
        Public funcVars As Double()
        Public c As Double
        Public isExtrMax As Boolean

        Public Sub New(constraintMatrix As Double()(), signs As String(), freeVariables As Double(), functionVariables As Double(), c As Double, isExtrMax As Boolean)
            Me.consMatrx = constraintMatrix
            Me.signs = signs
            Me.freeVars = freeVariables
            Me.funcVars = functionVariables
            Me.c = c
            Me.isExtrMax = isExtrMax
        End Sub
    End Class

    Public Class SimplexIndexResult
        ''' <summary>
        ''' A pair of integer indices returned together with the solver status in result.
        ''' </summary>
        Public index As Tuple(Of Integer, Integer)
        Public result As SimplexResult

        Public Sub New(index As Tuple(Of Integer, Integer), result As SimplexResult)
            Me.index = index
            Me.result = result
        End Sub
    End Class
End Namespace
