' Reads presentation records through a data context and maps them to model presentations, with
' every query filtered on the current application's code. Each public method opens its own
' context, materializes its query before disposing the context, and then maps the rows with the
' private DbContextToModel overloads, where the list overload calls the single-item one. Every
' public method logs its name on entry. On an exception it logs the error and returns a fallback
' value instead of throwing.
Imports System.Reflection

Namespace Evremex.Repository
    ''' <summary>
    ''' Every query is limited to the current application's Code_application_jalvelio.
    ''' </summary>
    Public Class PresentationMondialRepository
        Implements IPresentationRepository

        ''' <summary>
        ''' Returns only the presentations flagged Affiche, sorted by NomTraduction. On failure it
        ''' returns Nothing rather than an empty list.
        ''' </summary>
        Public Function GetListePresentation() As System.Collections.Generic.List(Of Model.Presentation) Implements IPresentationRepository.GetListePresentation

            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbContexts As List(Of DAO.EvremexPresentation)
                Using dc = New EvremexDataContext()
                    ' The database sorts by Nom, and then the rows are sorted again in memory by
                    ' NomTraduction after the first ToList. Enumerable.OrderBy is stable, so rows
                    ' with equal NomTraduction keep their Nom order.
                    dbContexts = (From source In dc.EvremexPresentation
                                  Where source.Affiche _
                                  And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                  Order By source.Nom
                                  Select source).ToList.OrderBy(Function(x) x.NomTraduction).ToList()

                End Using


                ' Mapping happens after the Using block, so it relies only on values already
                ' loaded into the materialized rows.
                Return DbContextToModel(dbContexts)

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                Return Nothing
            End Try


        End Function

        Public Function GetPresentation(codePresentation As Integer) As Model.Presentation Implements IPresentationRepository.GetPresentation
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbContexts As DAO.EvremexPresentation
                Using dc = New EvremexDataContext()
                    ' SingleOrDefault gives Nothing when no row matches. If two rows match, it
                    ' throws, and the Catch turns that into a Nothing result.
                    dbContexts = (From source In dc.EvremexPresentation
                                  Where source.Code_evremex_presentation = codePresentation _
                                  And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                  Select source).SingleOrDefault()

                End Using


                Return DbContextToModel(dbContexts)

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Finds the presentations used by the formule rows that match the given formule and base
        ''' codes.
        ''' </summary>
        Public Function GetPresentation(codeFormule As Integer, codeBase As Integer) As List(Of Model.Presentation) Implements IPresentationRepository.GetPresentation
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbContexts As List(Of DAO.EvremexPresentation)
                Using dc = New EvremexDataContext()
                    ' The two From clauses form a cross join, and the Where clause restricts it to
                    ' pairs with the same presentation code and application code. Distinct
                    ' collapses repeats, so three formule rows pointing at presentation 5 give one
                    ' result.
                    dbContexts = (From source In dc.EvremexFormule
                                  From sourcePresentation In dc.EvremexPresentation
                                  Where source.Code_evremex_formule = codeFormule _
                                  And source.Code_evremex_base = codeBase _
                                  And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                  And source.Code_evremex_presentation = sourcePresentation.Code_evremex_presentation _
                                  And source.Code_application_jalvelio = sourcePresentation.Code_application_jalvelio
                                  Select sourcePresentation).Distinct.ToList()

                End Using

                Return DbContextToModel(dbContexts)
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                ' This overload returns an empty list on failure, unlike the others, which return
                ' Nothing.
                Return New List(Of Model.Presentation)
            End Try
        End Function

        ''' <summary>
        ''' Copies only Code and Nom, and turns a missing row into Nothing.
        ''' </summary>
        Private Function DbContextToModel(dbContext As DAO.EvremexPresentation) As Model.Presentation

            If Not IsNothing(dbContext) Then
                Return New Model.Presentation() With {.Code = dbContext.Code_evremex_presentation, .Nom = dbContext.Nom}
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' A Nothing list gives Nothing, and an empty list gives an empty list. Each item is mapped
        ''' in order.
        ''' </summary>
        Private Function DbContextToModel(dbcontext As List(Of DAO.EvremexPresentation)) As List(Of Model.Presentation)

            If Not IsNothing(dbcontext) Then
                Dim modelList = New List(Of Model.Presentation)
                For Each item As DAO.EvremexPresentation In dbcontext
                    modelList.Add(DbContextToModel(item))
                Next
                Return modelList
            Else
                Return Nothing
            End If

        End Function
    End Class

End Namespace
