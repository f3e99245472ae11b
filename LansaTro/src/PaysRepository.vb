''' <summary>
''' Reads countries from the shared context db, with the same log-on-entry and Nothing-on-exception
''' pattern in every method. Besides the sorted full list and the lookup by Code_pays, it finds the
''' countries of a set of regions through the PaysRegion link rows, following each row's PaysX
''' reference.
''' </summary>
Public Class PaysRepository

    Public Shared Function GetListeElements() As List(Of Pays)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim data As List(Of Pays) =
                (From source In db.Pays
                 Select source).ToList()

            Return (
                    From x In data
                    Order By x.NomTraduction
                   ).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetElementByCode(codeElement As Integer) As Pays
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Return (
                    From source In db.Pays
                    Where source.Code_pays = codeElement
                    Select source
                   ).SingleOrDefault()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetListeElementsByRegions(listeRegions As List(Of Region)) As List(Of Pays)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Region codes are deduplicated first. A Nothing listeRegions throws here, so the
            ' method returns Nothing.
            Dim listeCodesRegion As List(Of Integer) =
                (From x In listeRegions
                 Select x.Code_region
                 Distinct).ToList
            ' Contains on the local code list becomes an IN test in the query, so only the
            ' matching link rows are loaded.
            Dim listeElements As List(Of PaysRegion) =
               (From source In db.PaysRegion
                Where listeCodesRegion.Contains(source.Code_region)).ToList

            ' A country linked to two of the given regions has two link rows, and Distinct keeps
            ' it once: links (P1,R1) and (P1,R2) give a single P1.
            Dim listeResultats As List(Of Pays) =
                (From source In listeElements
                 Select source.PaysX
                 Distinct).ToList

            Return (
                    From x In listeResultats
                    Order By x.NomTraduction
                   ).ToList

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

End Class
