''' <summary>
''' Reads, checks and rewrites the CritereProduction rows that link criteria to a production code
''' and a ration-type code, using the shared db context. ChargerListeCriteresByProduction calls the
''' shared loader and converts each Critere to its common form. The loader prefers rows for the
''' requested ration type and falls back to ration type 0. SauvegarderCriteres replaces a
''' production's links inside a transaction, while the other methods read, count or delete rows
''' directly. Failures are logged or shown to the user, and the methods then return an empty list or
''' False, or discard pending inserts and deletes, instead of rethrowing.
''' </summary>
Public Class CritereProductionRepository
  Inherits CritereCommunRepository

  ''' <summary>
  ''' Loads in display order (orderAlphabetique is False) and maps each Critere through
  ''' GetCritereCommun, keeping the loader's order.
  ''' </summary>
  Public Overrides Function ChargerListeCriteresByProduction(production As Production, typeRation As TypeRation) As System.Collections.Generic.List(Of CritereCommunEleveur)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    Dim criteres As List(Of Critere) = ChargerListeCriteresByProductionTypeRation(production.Code_production, typeRation.Code_type_ration, False)

    Dim listeCriteresCommun As New List(Of CritereCommunEleveur)
    For Each crit As Critere In criteres
      listeCriteresCommun.Add(crit.GetCritereCommun())
    Next
    Return listeCriteresCommun
  End Function

  ''' <summary>
  ''' Rows for the given ration type win. When codeTypeRation is Nothing, zero or negative, or
  ''' matches no rows, the production's type-0 rows are used instead. For example, production 5 with
  ''' type 2 and no type-2 rows returns the type-0 rows of production 5.
  ''' </summary>
  Public Shared Function ChargerListeCriteresByProductionTypeRation(codeProduction As Integer, codeTypeRation As Integer?, orderAlphabetique As Boolean) As List(Of Critere)

    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    Try
      Dim listeCritere As New List(Of Critere)

      If Not IsNothing(codeTypeRation) AndAlso codeTypeRation > 0 Then
        listeCritere = (From cp As CritereProduction In db.CritereProduction Where cp.Code_production = codeProduction And cp.Code_type_ration = codeTypeRation Select cp.CritereX).ToList
      End If
      If listeCritere.Count = 0 Then
        listeCritere = (From cp As CritereProduction In db.CritereProduction Where cp.Code_production = codeProduction And cp.Code_type_ration = 0 Select cp.CritereX).ToList
      End If

      For Each crit As Critere In listeCritere
        ' The requested ration type and production are stamped on each criterion, even when the
        ' type-0 fallback rows were loaded.
        crit.SetCodeTypeRation(Val(codeTypeRation))
        crit.SetCodeProduction(codeProduction)
      Next
      ' The flag picks the sort key: Ordre_affichage for display order, NomTraduction for
      ' alphabetical order.
      If Not orderAlphabetique Then
        listeCritere = listeCritere.OrderBy(Function(x) x.Ordre_affichage).ToList
      Else
        listeCritere = listeCritere.OrderBy(Function(x) x.NomTraduction).ToList
      End If

      Return listeCritere
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
      ' A failed query gives an empty list, which callers cannot tell apart from a production with
      ' no criteria.
      Return New List(Of Critere)
    End Try

  End Function

  Public Shared Function GetCriteresML() As List(Of Critere)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    Try
      ' Only rows for production code 3 with ration type 0 are read; ration-specific rows are
      ' ignored.
      Return (From crit In db.CritereProduction Where crit.Code_production = 3 And crit.Code_type_ration = 0 Select crit.CritereX).ToList
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
      Return New List(Of Critere)
    End Try
  End Function

  Public Shared Function IsCritereUtilise(codeCritere As Integer) As Boolean
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    Try
      ' Any link row for this criterion counts as a use, whatever its production or ration type.
      Dim count As Integer = (From listeCrit In db.CritereProduction Where listeCrit.Code_critere = codeCritere).Count
      If count > 0 Then
        Return True
      End If
    Catch ex As Exception
      ' Errors are shown in a message box, and execution then falls through to return False.
      FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
    End Try
    Return False
  End Function

  Public Shared Sub SupprimerCriteresByCodeProduction(codeProduction As Integer)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    Try
      ' Deletes the production's links for every ration type. On failure, pending inserts and
      ' deletes are discarded so the shared context does not submit them later.
      db.CritereProduction.DeleteAllOnSubmit(From ar In db.CritereProduction Where ar.Code_production = codeProduction)
      db.SubmitChanges()
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
      GestionBase.DiscardInsertsAndDeletes()
    End Try
  End Sub
  ''' <summary>
  ''' Replaces the production's links for one ration type with ListeCriteres, and gives every new
  ''' row Statut 1.
  ''' </summary>
  Public Shared Sub SauvegarderCriteres(codeProduction As Integer, codeTypeRation As Integer?, ByVal ListeCriteres As List(Of Critere))
    Dim connexionOuverteIci As Boolean = False
    Try
      ' The returned flag goes to FinirTransaction in Finally, which runs on both success and
      ' failure.
      connexionOuverteIci = DebuterTransaction()
      If Val(codeTypeRation) = 0 Then
        ' With ration type 0 or Nothing, every row of the production is removed, including
        ' ration-specific ones, so only type-0 links remain afterwards.
        db.CritereProduction.DeleteAllOnSubmit(From crit In db.CritereProduction Where crit.Code_production = codeProduction)
        db.SubmitChanges()

        ' A Nothing list only clears the links; an empty list has the same effect.
        If Not IsNothing(ListeCriteres) Then
          For Each element1 As Critere In ListeCriteres
            db.CritereProduction.InsertOnSubmit(New CritereProduction With {.Code_production = codeProduction, .Code_critere = element1.Code_critere, .Code_type_ration = 0, .Statut = 1})
          Next
          db.SubmitChanges()
        End If
      Else
        db.CritereProduction.DeleteAllOnSubmit(From crit In db.CritereProduction Where crit.Code_production = codeProduction And crit.Code_type_ration = codeTypeRation)
        db.SubmitChanges()

        If Not IsNothing(ListeCriteres) Then
          For Each element1 As Critere In ListeCriteres
            db.CritereProduction.InsertOnSubmit(New CritereProduction With {.Code_production = codeProduction, .Code_critere = element1.Code_critere, .Code_type_ration = codeTypeRation, .Statut = 1})
          Next
          db.SubmitChanges()
        End If
      End If
      ' The commit happens only after both the delete and the insert submits succeed, so a failed
      ' insert rolls back to the old links.
      db.Transaction.Commit()
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
      ' Rolls back and clears the transaction, then discards pending changes so the shared context
      ' does not keep them.
      If db.Transaction IsNot Nothing Then
        db.Transaction.Rollback()
        db.Transaction = Nothing
      End If
      GestionBase.DiscardInsertsAndDeletes()
    Finally
      FinirTransaction(connexionOuverteIci)
    End Try
  End Sub
End Class
