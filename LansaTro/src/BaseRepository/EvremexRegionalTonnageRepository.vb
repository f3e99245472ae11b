' Reads and writes regional tonnage rows for the region in CODE_REGION_BASE. Both list functions
' filter on that region code and sort by Nom. AjouterTonnage stamps the same code on each new row,
' so new rows show up in those lists. Every method logs its own name first, then reports any
' exception and returns Nothing or False, or just ends, rather than throwing.
Imports System.Reflection
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq
Namespace BaseRepository

Public Class EvremexRegionalTonnageRepository

    Public Shared Function GetListeTonnageDispo() As List(Of EvremexTonnageRegional)

        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            Dim table = db.EvremexTonnageRegional

            ' Affiche is an extra filter here, so this list is always a subset of what
            ' GetListeTonnage returns for the same data.
            Return table.Where(Function(source) _
                                   source.Code_region = CODE_REGION_BASE And source.Affiche).Select(Function(source) source).OrderBy(Function(source) source.Nom).ToList

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            ' On failure the caller gets Nothing rather than an empty list, so callers must test
            ' for Nothing before using the result.
            Return Nothing

        End Try
    End Function

    Public Shared Function GetListeTonnage() As List(Of EvremexTonnageRegional)

        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            Dim table = db.EvremexTonnageRegional

            Return table.Where(Function(source) _
                                   source.Code_region = CODE_REGION_BASE).Select(Function(source) source).OrderBy(Function(source) source.Nom).ToList

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            Return Nothing

        End Try
        
    End Function

    Friend Shared Sub ModifierTonnage(elementSource As EvremexTonnageRegional)

        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            ' Field edits come from the caller. This step only sets Statut to 2, and SubmitChanges
            ' then saves it with those edits. An exception is reported and logged, and the caller
            ' gets no signal.
            elementSource.Statut = 2
            db.SubmitChanges()

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

        End Try
    End Sub

    Friend Shared Sub AjouterTonnage(elementSource As EvremexTonnageRegional)

        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            ' The tonnage code is generated before the row is inserted. Code_region is forced to
            ' the base region whatever the caller set. Statut is 1 here, against 2 in
            ' ModifierTonnage.
            elementSource.SetCodeTonnage()
            elementSource.Code_region = CODE_REGION_BASE
            elementSource.Statut = 1
            db.EvremexTonnageRegional.InsertOnSubmit(elementSource)
            db.SubmitChanges()

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

        End Try
    End Sub

    Friend Shared Function SupprimerTonnage(elementSelectionne As EvremexTonnageRegional) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            db.EvremexTonnageRegional.DeleteOnSubmit(elementSelectionne)
            db.SubmitChanges()

            ' True is returned only when SubmitChanges completes. Any exception from the delete or
            ' the submit gives False.
            Return True

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

            Return False

        End Try
    End Function
End Class

End Namespace
