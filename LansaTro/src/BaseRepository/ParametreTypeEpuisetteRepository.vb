Imports LansaTro.BaseRepository
Namespace BaseRepository
Public Class ParametreTypeEpuisetteRepository
    ''' <summary>
    ''' Insération d'un nouveau parametre type epuisette
    ''' </summary>
    ''' <param name="codeParametre">Le parametre auquel lier le type epuisette</param>
    ''' <param name="listeTypesEpuisette">Les types epuisette à lier</param>
    ''' <remarks></remarks>
    Public Shared Sub SauvegarderTypeEpuisettes(codeParametre As Integer, listeTypesEpuisette As List(Of TypeEpuisette))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = DebuterTransaction()
            ' Old links are deleted and submitted first, in their own SubmitChanges, so the
            ' selected types are inserted against an empty set and no duplicate links arise.
            ' Both submits share one transaction, so the deletion is undone if the insert fails,
            ' and nothing is inserted if the deletion fails.
            If Not SupprimerTypeEpuisettes(codeParametre) Then Exit Sub
            For Each monAction As TypeEpuisette In listeTypesEpuisette
                ' Only selected types are linked; unselected ones stay removed, so an empty or
                ' all-unselected list leaves the parameter with no links.
                If (monAction.Etat.EstSelectionne) Then
                    db.ParametreTypeEpuisette.InsertOnSubmit(New ParametreTypeEpuisette With {.Code_parametre = codeParametre,
                                                                                              .Code_type_epuisette = monAction.Code_type_epuisette,
                                                                                              .Statut = 1})
                End If
            Next
            ' All inserts go to the database in this one submit, each with Statut set to 1.
            db.SubmitChanges()
            db.Transaction.Commit()

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller gets no sign that saving failed.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Suppression des types epuisette d'un parametre
    ''' </summary>
    ''' <param name="codeParametre">Le parametre dont il faut supprimer les types epuisette</param>
    ''' <remarks></remarks>
    Public Shared Function SupprimerTypeEpuisettes(codeParametre As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' With no matching rows nothing is deleted and the submit has no work to do.
            db.ParametreTypeEpuisette.DeleteAllOnSubmit(db.ParametreTypeEpuisette.Where(Function(ar) ar.Code_parametre = codeParametre))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Indique si un parametre est lié à des types epuisette
    ''' </summary>
    ''' <param name="codeParametre">Code du parametre</param>
    ''' <returns>True si le parametre est lié à des types epuisette</returns>
    ''' <remarks></remarks>
    Public Shared Function IsParametreUtilise(codeParametre As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim monComptage As Integer = 0
        ' This has no Try block, so unlike the other methods a database error reaches the caller.
        monComptage = db.ParametreTypeEpuisette.Where(Function(source) source.Code_parametre = codeParametre).Count()
        If monComptage > 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Récupération des types epuisette liés au parametre
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetElementByCodeParametre(codeParametre As Integer) As List(Of ParametreTypeEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim listComplet As List(Of ParametreTypeEpuisette) = (From atel In db.ParametreTypeEpuisette
                                                Where atel.Code_parametre = codeParametre
                                                Select atel).ToList
            Return listComplet
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' Failure returns Nothing rather than an empty list, so callers must check for it.
            Return Nothing
        End Try

    End Function

End Class
End Namespace
