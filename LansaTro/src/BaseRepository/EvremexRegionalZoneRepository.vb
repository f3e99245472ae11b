' Reads and writes regional zone rows for the region in CODE_REGION_BASE, following the same
' pattern as the tonnage repository. The two list functions return rows of that region sorted by
' Nom, and AjouterZone stamps new rows with that code so they appear there. Every method logs its
' name on entry and handles its own exceptions, so no error reaches the caller.
Imports System.Reflection
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq
Namespace BaseRepository

Public Class EvremexRegionalZoneRepository

    Public Shared Function GetListeZoneDispo() As List(Of EvremexZoneRegional)

        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            Dim table = db.EvremexZoneRegional

            ' Only rows of the base region whose Affiche flag is True are kept. The result is
            ' ordered alphabetically by Nom.
            Return table.Where(Function(source) _
                                   source.Code_region = CODE_REGION_BASE And source.Affiche).Select(Function(source) source).OrderBy(Function(source) source.Nom).ToList

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

            ' A failed query yields Nothing, not an empty list, after the error has been reported
            ' and logged.
            Return Nothing

        End Try
        
    End Function

    Public Shared Function GetListeZone() As List(Of EvremexZoneRegional)

        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            Dim table = db.EvremexZoneRegional

            Return table.Where(Function(source) _
                                   source.Code_region = CODE_REGION_BASE).Select(Function(source) source).OrderBy(Function(source) source.Nom).ToList

        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

            Return Nothing
        End Try
    End Function

    Friend Shared Sub ModifierZone(elementSource As EvremexZoneRegional)
        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            ' Only Statut is changed here, to 2. Any other edits the caller made to the entity are
            ' saved by the same SubmitChanges.
            elementSource.Statut = 2
            db.SubmitChanges()

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

        End Try
    End Sub

    Friend Shared Sub AjouterZone(elementSource As EvremexZoneRegional)
        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            ' SetCodeZone runs before the row is inserted, and the region code is overwritten with
            ' the base value. New rows get Statut 1.
            elementSource.SetCodeZone()
            elementSource.Code_region = CODE_REGION_BASE
            elementSource.Statut = 1
            db.EvremexZoneRegional.InsertOnSubmit(elementSource)
            db.SubmitChanges()

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

        End Try
    End Sub

    Friend Shared Function SupprimerZone(elementSelectionne As EvremexZoneRegional) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            db.EvremexZoneRegional.DeleteOnSubmit(elementSelectionne)
            db.SubmitChanges()

            ' The Boolean is the only failure signal: True after a successful submit, False after
            ' any exception.
            Return True

        Catch ex As Exception

            ErrorMessage(ex, MethodBase.GetCurrentMethod)

            EnvoieLog(False, False)

            Return False

        End Try
    End Function
End Class

End Namespace
