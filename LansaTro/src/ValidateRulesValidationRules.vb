' WPF validation rules that check text typed into bound fields before it reaches the source.
' PourcentageValidationRule requires a whole percentage. DonneesEconomiquesValidationRule requires
' a number and also records the outcome in the IsValide property of the shared currentCritereCell
' object.
Imports System.Globalization
Imports System.Windows.Controls

Public Class PourcentageValidationRule
    Inherits ValidationRule
    ''' <summary>
    ''' Empty input passes, so a percentage may be left blank. Otherwise the text must parse as an
    ''' Int32 and be at most 100, so "100" passes and "101" fails. Negative integers are not
    ''' rejected.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult

        If value = "" Then
            value = Nothing
            Return ValidationResult.ValidResult
        End If

        Dim testInt As Integer = Nothing
        If Not Int32.TryParse(value, testInt) Then
            Return New ValidationResult(False, Traduire("Saisissez un nombre", False, False, ""))
        End If
        testInt = Int32.Parse(value)

        ' Compares the original value with 100 through late binding, once TryParse has confirmed
        ' it holds an integer.
        If value > 100 Then
            Return New ValidationResult(False, Traduire("Un pourcentage ne peut dépasser 100", False, False, ""))
        End If

        Return ValidationResult.ValidResult

    End Function
End Class


Public Class DonneesEconomiquesValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        ' When no currentCritereCell is set, every input is accepted without checks.
        If IsNothing(currentCritereCell) Then Return ValidationResult.ValidResult

        ' Blank input is valid and also clears any earlier invalid flag on the cell.
        If value = "" Then
            value = Nothing
            currentCritereCell.IsValide = True
            Return ValidationResult.ValidResult
        End If

        Dim testFloat As Single
        ' Only a non-number marks the cell invalid. A number marks the cell valid again.
        If Not Single.TryParse(value, testFloat) Then
            currentCritereCell.IsValide = False
            Return New ValidationResult(False, Traduire("Saisissez un nombre", False, False, ""))
        End If

        currentCritereCell.IsValide = True
        Return ValidationResult.ValidResult
    End Function
End Class
