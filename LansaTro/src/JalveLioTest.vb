''' <summary>
''' Test edition, chosen when the assembly's name holds "test": its schema and creation script
''' carry a _test suffix, and VersionTest reports True.
''' </summary>
Public Class JalveLioTest
    Implements IVersion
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

    Function VersionTest() As Boolean Implements IVersion.VersionTest
        Return True
    End Function
End Class
