''' <summary>
''' Supplies the production IVersion settings: schema file SCHEMA2.DAT, creation script
''' ScriptCreation.txt, and False from VersionTest, unlike the _test names and True given by cv.
''' </summary>
Public Class VersionProduction
    Implements IVersion
    Public ReadOnly Property GetNomSchema As String Implements IVersion.GetNomSchema
        Get
            Return "SCHEMA2.DAT"
        End Get

    End Property

    Public ReadOnly Property GetNomScriptCreation As String Implements IVersion.GetNomScriptCreation
        Get
            Return "ScriptCreation.txt"
        End Get

    End Property

    Function VersionTest() As Boolean Implements IVersion.VersionTest
        Return False
    End Function
End Class
