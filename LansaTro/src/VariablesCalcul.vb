''' <summary>
''' The values an equation is evaluated with. GestionEquations reads each term that is not a number
''' as the name of one of its properties, named after the VARIABLE_EQUATION rows.
''' </summary>
Public Class VariablesCalcul
End Class
