Public Class CompareHelper

    ''' <summary>
    ''' Test si les dates existent et sont comparables
    ''' </summary>
    ''' <param name="a">Date 1</param>
    ''' <param name="b">Date 2</param>
    ''' <returns>True si les dates peuvent être comparées</returns>
    Public Shared Function IsComparable(Of T)(ByVal a As IComparable(Of T), ByVal b As IComparable(Of T)) As Boolean

        If IsNothing(a) And Not IsNothing(b) Then 'Si la date a est vide et date b n'est pas vide
            Return False
        ElseIf IsNothing(b) And Not IsNothing(a) Then 'Si la date b est vide et date a n'est pas vide
            Return False
        ElseIf IsNothing(a) And IsNothing(b) Then 'Si la date a et la date b sont vides
            ' Two empty values count as equal.
            Return True
        End If

        ' With both values present, this is True only when they are equal: 5 and 5 give True, 5
        ' and 7 give False. The cast fails if b is not a T.
        Return (a.CompareTo(CType(CObj(b), T)) = 0) 'true si les dates comparables
    End Function

End Class
