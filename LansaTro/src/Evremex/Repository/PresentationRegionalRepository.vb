' Reads regional presentation records from EvremexDataContext and turns them into
' Model.Presentation objects that carry only a code and a name. Every query is limited to the base
' region in Declarations.CODE_REGION_BASE, and the single-presentation and full-list queries are
' also limited to module code 8. Each public method opens its own context, fully loads the results
' before the Using block ends, then maps them outside it through the two DbContextToModel
' overloads. Any exception is logged. The list and single lookups then return Nothing, while the
' formula/base lookup returns an empty list.
Namespace Evremex.Repository
Public Class PresentationRegionalRepository
    Implements IPresentationRepository

    Public Function GetListePresentation() As System.Collections.Generic.List(Of Model.Presentation) Implements IPresentationRepository.GetListePresentation
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim c As System.Collections.Generic.List(Of EvremexPresentationRegional)
            ' ToList runs the query here, so the mapping after End Using never touches the
            ' disposed context.
            Using data As New EvremexDataContext
                Dim q = (From source In data.EvremexPresentationRegional _
                            Where source.Affiche And _
                                    source.Code_module_regional = 8 And _
                                    source.Code_region = Declarations.CODE_REGION_BASE
                            Select source
                            Order By source.Nom).ToList
                ' Sorts the loaded rows by Nom again, in memory, which gives the order the caller
                ' receives.
                c = (From x In q
                    Order By x.Nom).ToList
            End Using
            Return (DbContextToModel(c))
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function
    Public Function GetPresentation(ByVal codePresentation As Integer) As Model.Presentation Implements IPresentationRepository.GetPresentation
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim c As EvremexPresentationRegional
            Using data As New EvremexDataContext
                Dim q = From source In data.EvremexPresentationRegional _
                            Where source.Code_evremex_presentation_regional = codePresentation And _
                                    source.Code_module_regional = 8 And _
                                    source.Code_region = Declarations.CODE_REGION_BASE
                            Select source
                ' Returns Nothing when no row matches, and the mapper passes that Nothing through.
                ' If more than one row matches, it throws, and the Catch returns Nothing.
                c = q.SingleOrDefault

            End Using
            Return (DbContextToModel(c))
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    Public Function GetPresentation(ByVal codeFormule As Integer, ByVal codeBase As Integer) As System.Collections.Generic.List(Of Model.Presentation) Implements IPresentationRepository.GetPresentation
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim c As System.Collections.Generic.List(Of EvremexPresentationRegional)
            Using data As New EvremexDataContext
                ' Pairs formula rows with presentation rows on the presentation code and the
                ' module code, for the current application only. Distinct removes a presentation
                ' that several matching formula rows point to.
                c = (From source In data.EvremexFormuleRegional _
                        From sourcePresentation In data.EvremexPresentationRegional
                        Where source.Code_evremex_formule_regional = codeFormule And _
                            source.Code_evremex_base_regional = codeBase And _
                            source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
                            source.Code_evremex_presentation_regional = sourcePresentation.Code_evremex_presentation_regional And _
                            sourcePresentation.Code_module_regional = source.Code_module_regional And _
                            sourcePresentation.Code_region = Declarations.CODE_REGION_BASE
                        Select sourcePresentation).Distinct.ToList
            End Using

            Return Me.DbContextToModel(c)
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            ' Returns an empty list on failure, unlike the other lookups, so callers can loop over
            ' the result without a null check.
            Return New List(Of Model.Presentation)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing for a Nothing row. Otherwise it copies only the code and name.
    ''' </summary>
    Private Function DbContextToModel(ByVal dbContext As EvremexPresentationRegional) As Model.Presentation
        If Not IsNothing(dbContext) Then
            Return New Model.Presentation With {.Code = dbContext.Code_evremex_presentation_regional, .Nom = dbContext.Nom}
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Keeps the input order, mapping each row through the single-row overload. A Nothing list
    ''' gives Nothing rather than an empty list.
    ''' </summary>
    Private Function DbContextToModel(ByVal dbcontext As System.Collections.Generic.List(Of EvremexPresentationRegional)) As System.Collections.Generic.List(Of Model.Presentation)
        If Not IsNothing(dbcontext) Then
            Dim r As New System.Collections.Generic.List(Of Model.Presentation)
            For Each source In dbcontext
                r.Add(DbContextToModel(source))
            Next
            Return r
        End If
        Return Nothing
    End Function
End Class
End Namespace
