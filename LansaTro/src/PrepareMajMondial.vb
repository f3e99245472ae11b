''' <summary>
''' Preparation using table code 1. Both the archive and destination names are the type's update
''' file name, with _v2 appended for the production type, and the control file uses the
''' reference-dated name. Saving the state stamps Date_maj_txt in PARAM_BASE and submits; an error
''' there is logged and not rethrown.
''' </summary>
Public Class PrepareMajMondial
    Inherits PreparationMaj

    Public Overrides Function RenvoieCodeTable() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        RenvoieCodeTable = 1
    End Function

    Public Overrides Function GetNomFichierMAJ(typeMAJ As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        GetNomFichierMAJ = typeMAJ.RenvoieNomFichierDateReference

    End Function


    Public Overrides Function GetNomArchiveDestination(typeMaj As ITypeMAJ) As String
        Dim nomArchive As String

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        nomArchive = typeMaj.RenvoieNomFichierMAJ

        ' A non-production type keeps the name unchanged.
        If TypeOf typeMaj Is TypeMAJProduction Then
            nomArchive &= "_v2"
        End If

        Return nomArchive

    End Function

    Public Overrides Function GetNomArchive(typeMAJ As ITypeMAJ) As String

        Dim nomArchive As String

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        nomArchive = typeMAJ.RenvoieNomFichierMAJ

        If TypeOf typeMAJ Is TypeMAJProduction Then
            nomArchive &= "_v2"
        End If

        Return nomArchive

    End Function
    Public Overrides Sub SauvegarderEtatMaj()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            PARAM_BASE.Date_maj_txt = Now
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

End Class
