''' <summary>
''' Reads and replaces the breeding criteria stored for a calculation in the Calcul_critere_elevage
''' table through the shared Declarations.db context. The two readers filter by calculation, user
''' and region, use the base technician and region codes when a negative code is passed, and turn
''' any query error into an empty list or Nothing. The save method queues one insert per criterion,
''' plus an environment-effect row for criterion code 4. It then deletes the old base rows and
''' submits the queued inserts inside one transaction.
''' </summary>
Public Class CalculCritereElevageRepository

    ''' <summary>
    ''' Example: ChargerListeCriteresCalcul(12) returns the rows of calculation 12 filed under
    ''' CODE_TECHNICIEN_BASE and CODE_REGION_BASE.
    ''' </summary>
    Public Shared Function ChargerListeCriteresCalcul(codeCalcul As Integer, Optional codeUser As Integer = -1, Optional codeRegionUser As Integer = -1) As List(Of CalculCritereElevage)
        Ecritfunctionname(System.Reflection.MethodBase.GetCurrentMethod)
        If codeUser < 0 Then codeUser = Declarations.CODE_TECHNICIEN_BASE
        If codeRegionUser < 0 Then codeRegionUser = Declarations.CODE_REGION_BASE
        Try
            Dim ListeCriteres As New List(Of CalculCritereElevage)
            ListeCriteres = (From crit In Declarations.db.CalculCritereElevage Where crit.Code_calcul = codeCalcul And crit.Code_user = codeUser And crit.Code_region_user = codeRegionUser Select crit).ToList
            Return ListeCriteres

        Catch ex As Exception
            Return New List(Of CalculCritereElevage)
        End Try

    End Function

    Public Shared Function GetValeurCritere(codeCritere As Integer, codeCalcul As Integer, Optional codeUser As Integer = -1, Optional codeRegionUser As Integer = -1) As Single?
        Ecritfunctionname(System.Reflection.MethodBase.GetCurrentMethod)
        If codeUser < 0 Then codeUser = Declarations.CODE_TECHNICIEN_BASE
        If codeRegionUser < 0 Then codeRegionUser = Declarations.CODE_REGION_BASE
        Try
            ' SingleOrDefault throws when two rows match the four keys; the empty Catch then makes
            ' the method return Nothing, the same as for a missing row.
            Dim critere As CalculCritereElevage = (From cr In Declarations.db.CalculCritereElevage Where cr.Code_critere_elevage = codeCritere And cr.Code_calcul = codeCalcul And cr.Code_user = codeUser And cr.Code_region_user = codeRegionUser Select cr).SingleOrDefault
            If Not IsNothing(critere) Then Return critere.Valeur
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Sub SauvegarderCriteresCalcul(ListeCalculCritere As List(Of CalculCritereElevage), codeCalcul As Integer, effetEnvironnement As EffetEnvironnementCalcul)
        Ecritfunctionname(System.Reflection.MethodBase.GetCurrentMethod)
        ' The delete runs below, in the same transaction as the inserts sent by SubmitChanges.
        EcritLog("CritereElevage")

        For Each critereCommun As CalculCritereElevage In ListeCalculCritere
            ' Every copy is filed under the base technician and region and gets Statut 1, whatever
            ' user or region the incoming item carries.
            Dim calculCritereElevageR As New CalculCritereElevage With {
                .Code_calcul = codeCalcul,
                .Code_critere_elevage = critereCommun.Code_critere_elevage,
                .Code_user = CODE_TECHNICIEN_BASE,
                .Code_region_user = CODE_REGION_BASE,
                .Valeur = critereCommun.Valeur,
                .Statut = 1
            }
            db.CalculCritereElevage.InsertOnSubmit(calculCritereElevageR)

            ' Each time criterion code 4 appears in the list, one environment-effect row is
            ' queued, built from the single effetEnvironnement argument.
            If critereCommun.Code_critere_elevage = 4 Then
                EcritLog("EffetEnvironnement")
                Dim effetEnvR As New EffetEnvironnementCalcul With {
                    .Code_calcul = codeCalcul,
                    .Code_user = CODE_TECHNICIEN_BASE,
                    .Code_region_user = CODE_REGION_BASE,
                    .Batiment = effetEnvironnement.Batiment,
                    .Paille = effetEnvironnement.Paille,
                    .Eau = effetEnvironnement.Eau,
                    .Statut = 1
                }
                db.EffetEnvironnementCalcul.InsertOnSubmit(effetEnvR)

            End If
        Next
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = DebuterTransaction()
            ' Suppression des couples Variable / Valeur liés au calcul
            db.ExecuteCommand("Delete from Calcul_critere_elevage where Code_calcul = " & codeCalcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' In LINQ to SQL, queued inserts stay pending after a failed SubmitChanges, so
            ' DiscardInsertsAndDeletes is called after the rollback.
            DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

End Class
