''' <summary>
''' Reads and replaces the links between a production and its breeding criteria, limited to the
''' current application's code. Loading goes through the shared query
''' ChargerListeCriteresElevageByProduction, and the override turns each result into a common
''' criterion. Saving runs inside a transaction started by DebuterTransaction and ended by
''' FinirTransaction: it deletes every link for the production and application, then inserts one row
''' per given criterion.
''' </summary>
Public Class CritereElevageProductionRepository
    Inherits CritereCommunRepository

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function ChargerListeCriteresByProduction(production As Production, typeRation As TypeRation) As System.Collections.Generic.List(Of CritereCommunEleveur)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' False sorts by display order rather than by name; typeRation plays no part in the
        ' result.
        Dim listeCriteresElevage = ChargerListeCriteresElevageByProduction(production.Code_production, False)
        Dim listeCriteresCommun As New List(Of CritereCommunEleveur)
        For Each critere As CritereElevage In listeCriteresElevage
            listeCriteresCommun.Add(critere.GetCritereCommun)
        Next
        Return listeCriteresCommun
    End Function

    Public Shared Function ChargerListeCriteresElevageByProduction(ByVal codeProduction As Integer, ByVal orderAlphabetique As Boolean) As System.Collections.Generic.List(Of CritereElevage)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim ListCriteresDb As New List(Of CritereElevage)

            ' Rows are matched on both production and application code, and each row is projected
            ' to its CritereX criterion.
            ListCriteresDb = (From atel In db.CritereElevageProduction Where atel.Code_production = codeProduction And atel.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select atel.CritereX).ToList

            If Not orderAlphabetique Then
                Return ListCriteresDb.OrderBy(Function(x) x.Ordre_affichage).ToList
            Else
                Return ListCriteresDb.OrderBy(Function(x) x.Nom).ToList
            End If

        Catch ex As Exception
            ' Any query failure gives an empty list, so callers see the same result for an error
            ' as for a production with no criteria.
            Return New List(Of CritereElevage)
        End Try
    End Function

    Public Shared Function IsCritereUtilise(ByVal codeCritere As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The count covers every production and application, so a criterion linked anywhere
            ' counts as used.
            Dim result = (From listeCrit In db.CritereElevageProduction Where listeCrit.Code_critere_elevage = codeCritere).Count
            If result > 0 Then
                Return True
            End If

        Catch ex As Exception
            ' After the message is shown, execution falls through to return False.
            MsgBox(ex.Message)
        End Try
        Return False
    End Function

    Public Shared Sub SauvegarderCriteres(codeProduction As Integer, ByVal ListeCriteres As List(Of CritereElevage))
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = DebuterTransaction()
            ' Old rows are deleted and submitted before any insert, inside one transaction, so
            ' they are restored if the inserts fail.
            db.CritereElevageProduction.DeleteAllOnSubmit((From crit In db.CritereElevageProduction Where crit.Code_production = codeProduction And crit.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application))
            db.SubmitChanges()

            ' A Nothing list still commits the delete, leaving the production with no criteria, as
            ' an empty list does.
            If Not IsNothing(ListeCriteres) Then
                Dim LstFiltres = From element1 In ListeCriteres Select element1

                For Each element1 In LstFiltres
                    ' Each list element yields its own row with Statut set to 1, so repeated
                    ' elements give repeated rows.
                    db.CritereElevageProduction.InsertOnSubmit(New CritereElevageProduction() With {.Code_production = codeProduction, .Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, .Code_critere_elevage = element1.Code_critere_elevage, .Statut = 1})
                Next
                db.SubmitChanges()
            End If
            db.Transaction.Commit()
        Catch ex As Exception
            If db.Transaction IsNot Nothing Then
                Try
                    db.Transaction.Rollback()
                Catch
                End Try
            End If
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            ' Runs on success and failure alike, handing back the flag DebuterTransaction
            ' returned.
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

End Class
