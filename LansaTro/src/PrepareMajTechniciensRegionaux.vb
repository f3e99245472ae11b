' Supplies the regional technicians' settings to the PreparationMaj update flow: table code 8, a
' server folder taken from the REGION table, and file and archive names that carry a tech suffix.
' VerifierMAJTechniciensRegionaux creates it through GetPrepareMAJ.
Imports Ionic.Zip
Imports System.Deployment.Application
Imports System.Reflection

Public Class PrepareMajTechniciensRegionaux
    Inherits PreparationMaj

    Public Overrides Function RenvoieCodeTable() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' 8 is also the Type_table value that VerifierMAJTechniciensRegionaux.ForcerMaj uses to
        ' find the tables to reset.
        Return 8
    End Function

    Public Overrides Function GetChemin() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim RepertoireServeurFTP As String
        Dim codeTable As String = Declarations.CODE_REGION_BASE
        Dim nomTable = "REGION"
        Dim cheminCourantServeur As String = ""
        ' Looks up the REGION name for Declarations.CODE_REGION_BASE. The trailing slash added on
        ' return lets a file name be appended directly.
        RepertoireServeurFTP = GestionDonnees.RenvoieNom(codeTable, nomTable, cheminCourantServeur, "", "", False, True, True, "")
        Return RepertoireServeurFTP & "/"
    End Function

    Public Overrides Function GetNomArchive(ByVal typeMAJ As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomArchive = typeMAJ.RenvoieNomFichierMAJ
        nomArchive &= "_tech"
        Return nomArchive
    End Function

    Public Overrides Function GetNomArchiveDestination(ByVal typeMaj As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Adds the base region code after the suffix, so a base name A with region 12 gives
        ' A_tech12, while GetNomArchive gives A_tech.
        Return typeMaj.RenvoieNomFichierMAJ & "_tech" & Declarations.CODE_REGION_BASE
    End Function

    Public Overrides Sub SauvegarderEtatMaj()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Errors are logged and swallowed, so a failed date update does not stop the caller.
            ParamViewModel.MettreAJourDateMAJRegionTech()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Overrides Function GetNomFichierMAJ(ByVal typeMAJ As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomFichier = typeMAJ.RenvoieNomFichierDate()
        ' Replace is case-sensitive by default, so MAJ.TXT becomes MAJ_TECH.TXT but a name ending
        ' in lower-case .txt is left unchanged.
        nomFichier = Replace(nomFichier, ".TXT", "_TECH.TXT")
        Return nomFichier
    End Function


End Class
