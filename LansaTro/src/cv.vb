''' <summary>
''' Supplies the test IVersion settings: VersionTest returns True, and the schema and
''' creation-script names carry a _test suffix compared with VersionProduction.
''' </summary>
Public Class cv
    Implements IVersion

    Function VersionTest() As Boolean Implements IVersion.VersionTest
        Return True
    End Function

    Public ReadOnly Property GetNomSchema As String Implements IVersion.GetNomSchema
        Get
            Return "SCHEMA2_test.DAT"
        End Get

    End Property

    Public ReadOnly Property GetNomScriptCreation As String Implements IVersion.GetNomScriptCreation
        Get
            Return "ScriptCreation_test.txt"
        End Get

    End Property
End Class
