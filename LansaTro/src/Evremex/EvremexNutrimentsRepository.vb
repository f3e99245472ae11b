' Reads nutrient formula rows from the Basesandeasy context, always filtered to the current
' application code from GestionInterfaces.ApplicationJalveLio. Each method opens and disposes its
' own context, so calls are independent and may come in any order.
Imports LansaTro.Evremex.DAO

Namespace Evremex

    Public Class EvremexNutrimentsRepository

        Public Shared Function GetListeNutriments() As List(Of EvremexFormuleNutriment)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using db = New Basesandeasy
                    ' ToList runs the query inside the Using block, because a deferred query would
                    ' be enumerated after the context is disposed.
                    Return (From table In db.EvremexFormuleNutriment Where table.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select table).ToList
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On any error the caller gets Nothing, not an empty list, so callers must test
                ' for Nothing.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Retourne True si le nutriment a une valeur renseignée pour l'application
        ''' </summary>
        Friend Shared Function IsNutrimentUtilisable(code_nutriment As Integer, codeModule As Integer) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using db = New Basesandeasy
                    ' Counts rows for this nutrient and application whose Valeur is not null. For
                    ' example, two matching rows with one Valeur set give a count of 1, so the
                    ' result is True.
                    Dim count = (From table In db.EvremexFormuleNutriment Where (table.Code_nutriment = code_nutriment And table.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And table.Valeur.HasValue)).Count
                    If count > 0 Then Return True
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            ' Reached when no row matched or when the query threw, so a failure reads the same as
            ' an unusable nutrient.
            Return False
        End Function

    End Class

End Namespace
