Imports System.Reflection

''' <summary>
''' Reads and saves the INDICATEUR_PRODUCTION rows (limits and places of the indicators per production).
''' </summary>
Public Class IndicateurProductionRepository

    ''' <summary>
    ''' The row of the indicator for this production, breed and phase. A row of breed 0 or phase 0
    ''' (the production's default) serves where no exact row exists, the most exact first. When
    ''' codeIndicateurAlternatif is not -1, its row serves where the indicator has none.
    ''' </summary>
    Public Shared Function GetElement(codeProduction As Integer, codeRace As Integer, codeIndicateur As Integer, codePhase As Integer, codeIndicateurAlternatif As Integer) As IndicateurProduction
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            For Each code As Integer In {codeIndicateur, codeIndicateurAlternatif}
                If code = -1 Then Continue For
                Dim codeCherche As Integer = code
                Dim element = (From ip As IndicateurProduction In db.IndicateurProduction
                               Where ip.Code_indicateur = codeCherche AndAlso ip.Code_production = codeProduction AndAlso
                                     (ip.Code_race = codeRace OrElse ip.Code_race = 0) AndAlso
                                     (ip.Code_phase = codePhase OrElse ip.Code_phase = 0)
                               Order By ip.Code_race Descending, ip.Code_phase Descending
                               Select ip).FirstOrDefault()
                If Not IsNothing(element) Then Return element
            Next
            Return Nothing
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeElements() As List(Of IndicateurProduction)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Return db.IndicateurProduction.ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Return New List(Of IndicateurProduction)
        End Try
    End Function

    ''' <summary>The OptipHibre rows (X and Y indicators) of a production, for the breed or breed 0 and the phase or phase 0.</summary>
    Public Shared Function GetListeCodesOptiphibre(codeProduction As Integer, codeRace As Integer, codePhase As Integer) As List(Of IndicateurProduction)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Return (From ip As IndicateurProduction In db.IndicateurProduction
                    Where (ip.Code_indicateur = Declarations.CodesIndicateurs.OptipHibreX OrElse ip.Code_indicateur = Declarations.CodesIndicateurs.OptipHibreY) AndAlso
                          ip.Code_production = codeProduction AndAlso
                          (ip.Code_race = codeRace OrElse ip.Code_race = 0) AndAlso
                          (ip.Code_phase = codePhase OrElse ip.Code_phase = 0)
                    Order By ip.Code_indicateur, ip.Code_race Descending, ip.Code_phase Descending
                    Select ip).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Return New List(Of IndicateurProduction)
        End Try
    End Function

    ''' <summary>True when a workshop uses the indicator (INDICATEUR_ATELIER).</summary>
    Public Shared Function IsIndicateurAtelierUtilise(codeIndicateur As Integer) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Return db.IndicateurAtelier.Any(Function(ia) ia.Code_indicateur = codeIndicateur)
    End Function

    ''' <summary>
    ''' Replaces the indicator's rows with the active rows of the list, each under codeIndicateur,
    ''' inside one transaction. Returns False when the save failed, the stored rows then kept.
    ''' </summary>
    Public Shared Function SauvegarderProduction(liste As IList, codeIndicateur As Integer) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Dim connexionOuverteIci As Boolean = GestionBase.DebuterTransaction()
            Try
                db.IndicateurProduction.DeleteAllOnSubmit(From ip As IndicateurProduction In db.IndicateurProduction
                                                          Where ip.Code_indicateur = codeIndicateur)
                db.SubmitChanges()
                For Each ligne As IndicateurProduction In liste
                    If ligne.EstActive Then
                        Dim nouvelle As New IndicateurProduction
                        nouvelle.CopyFrom(ligne)
                        nouvelle.Code_indicateur = codeIndicateur
                        nouvelle.Statut = 1
                        db.IndicateurProduction.InsertOnSubmit(nouvelle)
                    End If
                Next
                db.SubmitChanges()
                db.Transaction.Commit()
            Finally
                GestionBase.FinirTransaction(connexionOuverteIci)
            End Try
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
        Return True
    End Function

End Class
