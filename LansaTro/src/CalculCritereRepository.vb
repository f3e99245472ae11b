''' <summary>
''' Reads and replaces the base criteria stored for a calculation in the Calcul_critere table, in
''' the same way as the breeding-criteria repository but without environment effects. The readers
''' replace negative user and region codes with the base codes and return an empty list or Nothing
''' on any error. The save copies each criterion under the base technician and region, then deletes
''' the old rows and submits the copies in one transaction.
''' </summary>
Public Class CalculCritereRepository

    Public Shared Function ChargerListeCriteresCalcul(codeCalcul As Integer, Optional codeUser As Integer = -1, Optional codeRegionUser As Integer = -1) As List(Of CalculCritere)
        Ecritfunctionname(System.Reflection.MethodBase.GetCurrentMethod)
        If codeUser < 0 Then codeUser = Declarations.CODE_TECHNICIEN_BASE
        If codeRegionUser < 0 Then codeRegionUser = Declarations.CODE_REGION_BASE
        Try
            Dim ListeCriteres As New List(Of CalculCritere)
            ListeCriteres = (From crit In Declarations.db.CalculCritere Where crit.Code_calcul = codeCalcul And crit.Code_user = codeUser And crit.Code_region_user = codeRegionUser Select crit).ToList
            Return ListeCriteres

        Catch ex As Exception
            Return New List(Of CalculCritere)
        End Try
    End Function

    Public Shared Function GetValeurCritere(codeCritere As Integer, codeCalcul As Integer, Optional codeUser As Integer = -1, Optional codeRegionUser As Integer = -1) As Single?
        Ecritfunctionname(System.Reflection.MethodBase.GetCurrentMethod)
        If codeUser < 0 Then codeUser = Declarations.CODE_TECHNICIEN_BASE
        If codeRegionUser < 0 Then codeRegionUser = Declarations.CODE_REGION_BASE
        Try
            ' More than one matching row makes SingleOrDefault throw, and the empty Catch turns
            ' that into a Nothing result.
            Dim critere As CalculCritere = (From cr In Declarations.db.CalculCritere Where cr.Code_critere = codeCritere And cr.Code_calcul = codeCalcul And cr.Code_user = codeUser And cr.Code_region_user = codeRegionUser Select cr).SingleOrDefault
            If Not IsNothing(critere) Then Return critere.Valeur
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Sub SauvegarderCriteresCalcul(ListeCalculCritere As List(Of CalculCritere), codeCalcul As Integer)
        EcritLog("CalculCritere")
        ' The transaction starts before the loop and outside the Try; the returned flag is passed
        ' to FinirTransaction in the Finally.
        Dim connexionOuverteIci As Boolean = DebuterTransaction()

        ' The delete below runs in the same transaction as the SubmitChanges, so a failure
        ' keeps the previous criteria. An empty list leaves the calculation with no base
        ' criteria.
        For Each critereCommun As CalculCritere In ListeCalculCritere
            Dim calculCritereR As New CalculCritere With {
                .Code_calcul = codeCalcul,
                .Code_critere = critereCommun.Code_critere,
                .Code_user = CODE_TECHNICIEN_BASE,
                .Code_region_user = CODE_REGION_BASE,
                .Valeur = critereCommun.Valeur,
                .Statut = 1
            }
            db.CalculCritere.InsertOnSubmit(calculCritereR)
        Next
        Try
            ' Suppression des couples Variable / Valeur liés au calcul
            db.ExecuteCommand("Delete from Calcul_critere where Code_calcul = " & codeCalcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' The rollback expects DebuterTransaction to have left a transaction on db.
            ' DiscardInsertsAndDeletes follows because the queued inserts remain pending on the
            ' shared context after a failed submit.
            db.Transaction.Rollback()
            DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub
End Class
