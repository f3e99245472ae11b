Imports System.Runtime.CompilerServices

Namespace ExtentionsMethods
    ''' <summary>
    ''' The comparison that the entity setters write as field.IsEquals(value), where they import
    ''' this namespace: the same rule as FunctionsApplication.IsEquals (Nothing equals only Nothing,
    ''' otherwise Equals decides).
    ''' </summary>
    Public Module Comparaisons
        <Extension()>
        Public Function IsEquals(Of T)(ByVal valeur As T, ByVal autre As Object) As Boolean
            Return FunctionsApplication.IsEquals(valeur, autre)
        End Function
    End Module
End Namespace
