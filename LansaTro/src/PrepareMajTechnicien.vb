''' <summary>
''' Preparation using table code 6, with the technician variants of the type's names for the
''' archive, the destination archive and the control file. Its PrepareMaj prepares the production
''' type alone, whatever VERSION_TEST and MajVersionProduction say. Saving the state stamps
''' Date_maj_tech_txt in PARAM_BASE and logs any error.
''' </summary>
Public Class PrepareMajTechnicien
    Inherits PreparationMaj
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function GetNomArchive(typeMAJ As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        GetNomArchive = typeMAJ.RenvoieNomFichierMAJTech

    End Function

    Public Overrides Function RenvoieCodeTable() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        RenvoieCodeTable = 6
    End Function

    Public Overrides Function GetNomFichierMAJ(typeMAJ As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        GetNomFichierMAJ = typeMAJ.RenvoieNomFichierDateTech
    End Function

    Public Overrides Function PrepareMaj() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        typesMAJ = New List(Of ITypeMAJ)

        ' Only the production type is added, so typesMAJ holds a single entry and the loop below
        ' runs once.
        typesMAJ.Add(New TypeMAJProduction())

        For Each typeMAJ In typesMAJ
            If Not PrepareMaj(typeMAJ) Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Overrides Function GetNomArchiveDestination(typeMaj As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        GetNomArchiveDestination = typeMaj.RenvoieNomFichierMAJTech

    End Function

    Public Overrides Sub SauvegarderEtatMaj()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            PARAM_BASE.Date_maj_tech_txt = Now
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub
End Class
