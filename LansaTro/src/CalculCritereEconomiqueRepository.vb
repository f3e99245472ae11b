''' <summary>
''' Reads and writes the per-calculation criterion values held in the shared db context, keyed by
''' calculation, criterion, user and region. The two readers treat a negative user or region code as
''' the base technician and base region. On a failed query they return an empty list or Nothing
''' instead of raising. Saving touches only base rows: it matches the input to existing rows by
''' criterion code, then submits updates, inserts and deletes together.
''' </summary>
Public Class CalculCritereEconomiqueRepository

    Public Shared Function ChargerListeCriteresCalcul(ByVal codeCalcul As Integer, Optional ByVal codeUser As Integer = -1, Optional ByVal codeRegionUser As Integer = -1) As List(Of CalculCritereEconomique)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' A negative code, including the -1 default, selects the base technician, and the region
        ' below follows the same rule, so passing only codeCalcul reads the base rows.
        If codeUser < 0 Then
            codeUser = CODE_TECHNICIEN_BASE
        End If
        If codeRegionUser < 0 Then
            codeRegionUser = CODE_REGION_BASE
        End If

        Try

            Dim li As New List(Of CalculCritereEconomique)

            li = (From crit In db.CalculCritereEconomique Where crit.Code_calcul = codeCalcul And crit.Code_user = codeUser And crit.Code_region_user = codeRegionUser).ToList

            Return li

        Catch ex As Exception
            Return New List(Of CalculCritereEconomique)
        End Try

    End Function

    Public Shared Function GetValeurCritere(ByVal codeCritere As Integer, ByVal codeCalcul As Integer, Optional ByVal codeUser As Integer = -1, Optional ByVal codeRegionUser As Integer = -1) As Nullable(Of Single)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If codeUser < 0 Then
            codeUser = CODE_TECHNICIEN_BASE
        End If
        If codeRegionUser < 0 Then
            codeRegionUser = CODE_REGION_BASE
        End If

        Try

            ' SingleOrDefault raises if two rows share this key; the empty Catch then falls
            ' through to Nothing, as when no row exists.
            Dim calc = (From cr In db.CalculCritereEconomique Where cr.Code_critere_economique = codeCritere _
                            And cr.Code_calcul = codeCalcul And cr.Code_user = codeUser And cr.Code_region_user = codeRegionUser).SingleOrDefault

            If Not IsNothing(calc) Then
                Return calc.Valeur
            End If

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    Public Shared Sub SauvegarderCriteresCalcul(ByVal ListeCalculCritere As List(Of CalculCritereEconomique), ByVal codeCalcul As Integer)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' All base technician and region rows of this calculation are updated, inserted or deleted
        ' in the same submit, so the list fully replaces them.
        Dim existants = (From crit In db.CalculCritereEconomique Where crit.Code_calcul = codeCalcul And crit.Code_user = CODE_TECHNICIEN_BASE And crit.Code_region_user = CODE_REGION_BASE).ToList

        GestionApplication.EcritLog("CritereEconomique")

        For Each calcCrit As CalculCritereEconomique In ListeCalculCritere
            Dim existant = existants.FirstOrDefault(Function(e) e.Code_critere_economique = calcCrit.Code_critere_economique)
            If Not IsNothing(existant) Then
                existant.Valeur = calcCrit.Valeur
                existant.Statut = CByte(1)
                ' Each matched row is updated in place and removed from existants, so after the
                ' loop that list holds only base rows whose criterion is absent from the input.
                existants.Remove(existant)
                Continue For
            End If
            ' A criterion with no existing base row gets a new row stamped with the base
            ' technician and region, whatever user or region the input object carries.
            Dim toInsert As New CalculCritereEconomique With {
            .Code_calcul = codeCalcul,
            .Code_critere_economique = calcCrit.Code_critere_economique,
            .Code_user = CODE_TECHNICIEN_BASE,
            .Code_region_user = CODE_REGION_BASE,
            .Valeur = calcCrit.Valeur,
            .Statut = CByte(1)
            }
            db.CalculCritereEconomique.InsertOnSubmit(toInsert)
        Next
        db.CalculCritereEconomique.DeleteAllOnSubmit(existants)

        Try
            ' A failed submit is logged and not rethrown, so the caller gets no sign that the
            ' criteria were not saved.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub


End Class
