' Checks and records regional technicians' updates for one region, fixed by the code passed to the
' constructor. The remote and local subfolders are both that region's name. File and archive names
' get the same tech suffixes as in PrepareMajTechniciensRegionaux, which GetPrepareMAJ returns.
' ForcerMaj deletes this region's unsynchronised update states for type-8 tables.
' SauvegarderEtatMAJ stores DateMajASauvegarder in the region's ParamRegion row, so that property
' must be set before it is called.
Imports Ionic.Zip
Public Class VerifierMAJTechniciensRegionaux
    Inherits IVerifierMAJDonnees

    Public Sub New(ByVal codeRegion As Integer)
        Me.CodeRegion = codeRegion
    End Sub

    Public Overrides Function RenvoieSousDossier() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return RegionModel.GetElementByCode(CodeRegion).Nom
    End Function

    Public Overrides Function GetNomFichierDate(ByVal typeMaj As ITypeMAJ)
        Dim fichier = typeMaj.RenvoieNomFichierDate()
        ' Same naming as PrepareMajTechniciensRegionaux.GetNomFichierMAJ, so both sides refer to
        ' the same file.
        fichier = Replace(fichier, ".TXT", "_TECH.TXT")
        Return fichier
    End Function

    Public Overrides Function GetNomArchive(ByVal typeMaj As ITypeMAJ)
        Dim nomArchive = typeMaj.RenvoieNomFichierMAJ
        nomArchive &= "_tech"
        Return nomArchive
    End Function

    ''' <summary>
    ''' Supprimer es états non pris en compte par cette application ainsi que pour les demandes de synchro. 
    ''' </summary>
    Public Overrides Sub ForcerMaj()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' ToList runs the query once before the loop, so the list of table names is fixed
            ' while EtatMAJ rows are being marked for deletion.
            Dim tableasup = (From source In db.TableDefinition _
                      Where source.Type_table = 8 _
                      Select source.Nom).ToList

            For Each tableAS In tableasup
                ' SingleOrDefault expects at most one pending row per table, technician and
                ' region. A second match throws and jumps to the Catch, and nothing is submitted.
                Dim monEtat = (From source In db.EtatMAJ _
             Where source.Nom_table = tableAS _
             And source.Synchronise = False _
             And source.Code_user = CODE_TECHNICIEN_BASE _
             And source.Code_region_user = Me.CodeRegion
             Select source).SingleOrDefault
                If Not IsNothing(monEtat) Then
                    db.EtatMAJ.DeleteOnSubmit(monEtat)
                End If
            Next
            ' One SubmitChanges after the loop applies all deletions together, and the region date
            ' is reset only after that.
            db.SubmitChanges()

            ParamViewModel.ReinitialiserAJourDateMAJRegion()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub


    Public Overrides Function RenvoieDateMajBase() As Nullable(Of Date)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return ParamViewModel.RenvoieDateMajRegion(Me.CodeRegion)
    End Function

    Public Overrides Function RenvoieSousDossierLocal() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return RegionModel.GetElementByCode(Me.CodeRegion).Nom
    End Function

    Public Overrides Function GetPrepareMAJ() As PreparationMaj
        Return New PrepareMajTechniciensRegionaux
    End Function

    Public Overrides Property DateMajASauvegarder As Date?

    Public Overrides Function RenvoieAdditifMAJLocal() As String
        ' The region code from the constructor is returned as text, so region 12 gives "12".
        Return Me.CodeRegion
    End Function

    Public Overrides Sub SauvegarderEtatMAJ()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim etatRegion = (From source In db.ParamRegion Where source.Code_region = Me.CodeRegion Select source).SingleOrDefault
            If Not IsNothing(etatRegion) Then
                ' Only moves the stored date forward. An empty stored date takes the new value, a
                ' later new date replaces it, and an earlier or equal one leaves the row
                ' unchanged. If DateMajASauvegarder is Nothing, the comparison yields Nothing,
                ' which the If treats as False.
                If IsNothing(etatRegion.Date_maj_region_tech_txt) OrElse DateMajASauvegarder > etatRegion.Date_maj_region_tech_txt Then etatRegion.Date_maj_region_tech_txt = DateMajASauvegarder
            Else
                ' No row exists yet for this region, so a new one is inserted holding the date as
                ' given.
                etatRegion = New ParamRegion
                etatRegion.Code_region = Me.CodeRegion
                etatRegion.Date_maj_region_tech_txt = Me.DateMajASauvegarder
                db.ParamRegion.InsertOnSubmit(etatRegion)
            End If
            db.SubmitChanges()
        Catch ex As Exception
            ' Failures are only logged, so the caller is not told that the date was not saved.
            EcritLog(ex.ToString)
        End Try

    End Sub

End Class
