' Holds one usage value keyed by atelier, formula and base codes, and orders such entries for
' sorted lists.
Imports LansaTro.Evremex.Model
Namespace Evremex.Model
Public Class ModeEmploi
    Implements ICloneable, IComparable(Of ModeEmploi)


    Public Property CodeAtelier As Integer
    Public Property CodeFormule As Integer
    Public Property CodeBase As Integer
    Public Property Valeur As Nullable(Of Single)

    Public Sub New()

    End Sub

    Public Sub New(ByVal codeAtelier As Integer, ByVal codeFormule As Integer, ByVal codeBase As Integer, ByVal valeur As Nullable(Of Single))
        Me.CodeAtelier = codeAtelier
        Me.CodeFormule = codeFormule
        Me.CodeBase = codeBase
        Me.Valeur = valeur
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Sorts by atelier, then base, then formula, which differs from the constructor's parameter
    ''' order. Valeur is ignored, so entries with the same three codes compare as equal.
    ''' </summary>
    Public Function CompareTo(ByVal other As ModeEmploi) As Integer Implements IComparable(Of ModeEmploi).CompareTo
        Dim result As Integer = CodeAtelier.CompareTo(other.CodeAtelier)
        If result = 0 Then result = CodeBase.CompareTo(other.CodeBase)
        If result = 0 Then result = CodeFormule.CompareTo(other.CodeFormule)
        Return result
    End Function

End Class
End Namespace
