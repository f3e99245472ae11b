''' <summary>
''' Checks the regional data updates of one region, fixed at construction. The site folder, the
''' archive and the date file are the ones PrepareMajRegional publishes.
''' </summary>
Public Class VerifierMAJRegionaux
    Inherits IVerifierMAJDonnees

    Public Sub New(ByVal codeRegion As Integer)
        Me.CodeRegion = codeRegion
    End Sub

    Public Overrides Property DateMajASauvegarder As Date?

    Public Overrides Function RenvoieSousDossier() As String
        Return RegionModel.GetElementByCode(CodeRegion).Nom
    End Function

    Public Overrides Function RenvoieSousDossierLocal() As String
        Return RegionModel.GetElementByCode(CodeRegion).Nom
    End Function

    Public Overrides Function RenvoieAdditifMAJLocal() As String
        Return CStr(CodeRegion)
    End Function

    ''' <summary>The same name as PrepareMajRegional.GetNomFichierMAJ.</summary>
    Public Overrides Function GetNomFichierDate(ByVal typeMaj As ITypeMAJ) As Object
        Dim fichier As String = typeMaj.RenvoieNomFichierDate
        If GestionInterfaces.ApplicationJalveLio.Icownic Then fichier = Replace(fichier, ".TXT", "_ICOWNIC.TXT")
        Return fichier
    End Function

    ''' <summary>The same name as PrepareMajRegional.GetNomArchive.</summary>
    Public Overrides Function GetNomArchive(ByVal typeMaj As ITypeMAJ) As Object
        Dim nomArchive As String = typeMaj.RenvoieNomFichierMAJ
        If GestionInterfaces.ApplicationJalveLio.Icownic Then nomArchive &= "_icownic"
        Return nomArchive
    End Function

    ''' <summary>
    ''' Forgets the update states of the regional tables (type 3) of the base technician in this
    ''' region, then sets the region's update date back, so the next check takes every table.
    ''' </summary>
    Public Overrides Sub ForcerMaj()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim tables = (From source In db.TableDefinition Where source.Type_table = CodesTypesTables.Regional Select source.Nom).ToList
            For Each nomTable In tables
                db.EtatMAJ.DeleteAllOnSubmit(From etat In db.EtatMAJ
                                             Where etat.Nom_table = nomTable And etat.Code_user = CODE_TECHNICIEN_BASE And
                                                   etat.Code_region_user = Me.CodeRegion)
            Next
            db.SubmitChanges()
            ParamViewModel.ReinitialiserAJourDateMAJRegion()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Overrides Function RenvoieDateMajBase() As Date?
        Return ParamViewModel.RenvoieDateMajRegion(Me.CodeRegion)
    End Function

    Public Overrides Function GetPrepareMAJ() As PreparationMaj
        Return New PrepareMajRegional
    End Function

    ''' <summary>The region's date only moves forward; the first save creates its row.</summary>
    Public Overrides Sub SauvegarderEtatMAJ()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim etatRegion = (From source In db.ParamRegion Where source.Code_region = Me.CodeRegion Select source).SingleOrDefault
            If Not IsNothing(etatRegion) Then
                If IsNothing(etatRegion.Date_maj_region_txt) OrElse DateMajASauvegarder > etatRegion.Date_maj_region_txt Then etatRegion.Date_maj_region_txt = DateMajASauvegarder
            Else
                etatRegion = New ParamRegion With {.Code_region = Me.CodeRegion, .Date_maj_region_txt = Me.DateMajASauvegarder}
                db.ParamRegion.InsertOnSubmit(etatRegion)
            End If
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
End Class
