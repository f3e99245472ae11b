Namespace Evremex.Model
''' <summary>
''' A mineral base as chosen for a formula: its code, name and display order. Bases are compared by
''' Code alone.
''' </summary>
Public Class Base
    Implements IComparable(Of Base)

    Public Property Code As Integer
    Public Property Nom As String
    Public Property OrdreAffichage As Integer

    Public Function CompareTo(ByVal other As Base) As Integer Implements IComparable(Of Base).CompareTo
        Return Code.CompareTo(other.Code)
    End Function

End Class
End Namespace
