''' <summary>
''' Preparation using table code 3, tied to the base region. Uploads go under a subfolder named
''' after the region. When GestionInterfaces.ApplicationJalveLio.Icownic is set, the archive and the
''' control file get an icownic suffix. Saving the state is left to ParamViewModel, and errors are
''' only logged.
''' </summary>
Public Class PrepareMajRegional
    Inherits PreparationMaj

    Public Overrides Function RenvoieCodeTable() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Return 3
    End Function

    Public Overrides Function GetChemin() As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Return GestionDonnees.RenvoieNom(CODE_REGION_BASE, "REGION", "", "", "", False, True, True, "") & "/"
    End Function

    Public Overrides Function GetNomArchive(typeMAJ As ITypeMAJ) As String
        Dim nomArchive As String

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        nomArchive = typeMAJ.RenvoieNomFichierMAJ

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            nomArchive &= "_icownic"
        End If

        Return nomArchive
    End Function

    Public Overrides Function GetNomArchiveDestination(typeMaj As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The destination name skips the icownic suffix and appends the region code directly: a
        ' type name MAJ with region 12 gives MAJ12.
        GetNomArchiveDestination = typeMaj.RenvoieNomFichierMAJ() & CODE_REGION_BASE

    End Function
    Public Overrides Sub SauvegarderEtatMaj()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ParamViewModel.MettreAJourDateMAJRegion()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    Public Overrides Function GetNomFichierMAJ(typeMAJ As ITypeMAJ) As String
        Dim nomFichierMAJ As String

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        nomFichierMAJ = typeMAJ.RenvoieNomFichierDate
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' Replace compares case-sensitively by default, so only an upper-case .TXT is
            ' rewritten: MAJ.TXT becomes MAJ_ICOWNIC.TXT.
            nomFichierMAJ = Replace(nomFichierMAJ, ".TXT", "_ICOWNIC.TXT")
        End If

        Return nomFichierMAJ
    End Function

End Class
