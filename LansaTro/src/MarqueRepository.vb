' Reads Marque rows through a Baseminenix context in three ways: by code, by the presentations
' linked to an application code, and as a name-sorted list of code and name pairs limited to
' presentations available for the initial technician and region. Each method logs its own name,
' then opens and disposes its own context. When an exception occurs, the error is logged and the
' caller receives Nothing or an empty list rather than the exception.
Imports System.Data.Linq.SqlClient
Public Class MarqueRepository


    Public Shared Function GetElementByCode(code As Integer) As Marque
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using bdd As New Baseminenix
                Dim queryByCode = From source As Marque In bdd.Marque
                           Where source.Code_marque = code
                           Select source

                ' A code with no matching row also yields Nothing, which callers cannot tell apart
                ' from a failed query.
                Dim marque = queryByCode.FirstOrDefault()
                Return marque

            End Using

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function
    Public Shared Function GetElementByCodeSolution(codeSolution As Integer) As List(Of Marque)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using base As New Baseminenix
                ' AsEnumerable pairs every Marque with every Presentation row in memory. The Where
                ' keeps pairs with equal presentation codes whose presentation belongs to
                ' codeSolution, so a Marque appears once for each matching Presentation row.
                Dim query = From marque_presentation In base.Marque.AsEnumerable.SelectMany(Function(source) base.Presentation, _
                                                                        (Function(source, sourcePr) New With {.source = source, .sourcePr = sourcePr})) _
                          Where marque_presentation.source.Code_presentation = marque_presentation.sourcePr.Code_presentation _
                          AndAlso marque_presentation.sourcePr.Code_application_jalvelio = codeSolution _
                          Select marque_presentation.source
                ' ToList runs inside Using so the query is read before the context is disposed.
                Return query.ToList()

            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of Marque)
        End Try

    End Function

    Friend Shared Function GetListeElementsEntite() As List(Of ElementMondial)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listePresentation = TechnicienModel.GetListePresentationDispo( _
                CODE_TECHNICIEN_INI, _
                CODE_REGION_BASE)

            ' Without a presentation list the method returns Nothing, not an empty list.
            If IsNothing(listePresentation) Then Return Nothing

            Dim listeCodesPresentations = (From source In listePresentation
                                           Select source.Code_presentation).ToList()

            ' An empty list falls back to the application's own presentation code, so the filter
            ' below still has one code to match.
            If listeCodesPresentations.Count = 0 Then listeCodesPresentations.Add(GestionInterfaces.ApplicationJalveLio.Code_presentation)
            Using bdd As New Baseminenix

                ' AndAlso binds tighter than OrElse, so brands with no presentation always pass.
                ' The other brands must have a presentation that belongs to the current
                ' application and appears in the allowed codes.
                Dim query = (From marque In bdd.Marque
                             Where _
                             Not marque.Code_presentation.HasValue _
                             OrElse marque.PresentationX.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                AndAlso listeCodesPresentations.Contains(marque.Code_presentation.GetValueOrDefault())) _
                                .OrderBy(Function(marque) marque.Nom)

                Dim queryLight As List(Of ElementMondial)

                ' The projection to code and name pairs keeps the name ordering from the query
                ' above.
                queryLight = (From marque In query
                             Select New ElementMondial(marque.Code_marque, marque.Nom)).ToList()



                Return queryLight
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        ' Reached only when an exception was caught.
        Return Nothing
    End Function

End Class
