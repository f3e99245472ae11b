''' <summary>
''' Queries NiveauCI rows from the shared db context by calculation step and production code; on any
''' exception, each method logs the message and returns an empty list.
''' </summary>
Public Class NiveauCIRepository
    Public Shared Function GetListeElementsByEtape(codeEtape As Integer, codeProduction As Integer) As List(Of NiveauCI)
        Try
            ' The query runs only at ToList, so database errors are raised inside the Try.
            Dim requete = From niv In db.NiveauCI
                          Where niv.Code_etape_calcul = codeEtape AndAlso niv.Code_production = codeProduction
                          Select niv
                          Order By niv.Ordre_affichage

            Return requete.ToList()
        Catch ex As Exception
            EcritLog(ex.Message)
            Return New List(Of NiveauCI)()
        End Try
    End Function
    Public Shared Function GetListeElementsMin(codeEtape As Integer, codeProduction As Integer, min As Single) As List(Of NiveauCI)
        Try
            ' The threshold is clamped at zero and then rounded to one decimal, so -3 gives 0 and
            ' 2.46 gives 2.5. The comparison is strict and Robot rows are excluded. No ordering is
            ' applied.
            Dim requete = From niv In db.NiveauCI
                          Where niv.Code_etape_calcul = codeEtape AndAlso niv.Code_production = codeProduction AndAlso niv.Valeur > Math.Round(Math.Max(min, 0), 1) AndAlso
                          niv.Robot = False
                          Select (niv)

            Return requete.ToList()
        Catch ex As Exception
            EcritLog(ex.Message)
            Return New List(Of NiveauCI)()
        End Try
    End Function
End Class
