' Reads regional base rows from EvremexDataContext, keeping only rows for the current application
' code and the CODE_REGION_BASE region, and turns them into Model.Base objects. Each public method
' opens its own context, runs its query to completion inside the Using block, and only then maps
' the rows through the two private DbContextToModel overloads. Every public method catches any
' exception, logs it and returns a fallback value, so callers must expect Nothing (or False)
' instead of an exception.
Imports LansaTro.Evremex.Model
Imports System.Reflection
Imports LansaTro.Evremex.DAO
Imports System
Imports System.Linq
Imports System.Collections.Generic

Namespace Evremex.Repository

    Public Class BaseRegionalRepository
        Implements IBaseRepository


        ''' <summary>
        ''' On ne récupère que les bases qui sont dans la région de evremex
        ''' </summary>
        Public Function GetListeBases() As System.Collections.Generic.List(Of Model.Base) Implements IBaseRepository.GetListeBases

            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbList As List(Of EvremexBaseRegional)
                Using context As New EvremexDataContext
                    ' ToList runs the deferred query while the context is still open; mapping a
                    ' lazy query after End Using would read from a disposed context.
                    dbList = (From source In context.EvremexBaseRegional
                              Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application AndAlso
                                    source.Code_region = CODE_REGION_BASE
                              Order By source.Ordre_affichage
                              Select source).ToList()
                End Using
                ' An empty result maps to an empty list, not Nothing.
                Return DbContextToModel(dbList)
            Catch e As Exception
                Logger.ErrorMessage(e, MethodBase.GetCurrentMethod)
                ' Nothing here signals a failure, which the caller can tell apart from an empty
                ' list.
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' On ne récupère que les bases qui sont dans la région de evremex et qui sont utilisées par des formulas
        ''' de la region
        ''' </summary>
        Public Function GetListeBasesUtilise() As System.Collections.Generic.List(Of Model.Base) Implements IBaseRepository.GetListeBasesUtilise

            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbList As List(Of EvremexBaseRegional)
                Using context As New EvremexDataContext
                    ' The two sources are cross-joined, so a base comes back once per matching
                    ' formula; Distinct collapses these repeats, and bases with no formula in the
                    ' same region drop out.
                    dbList = (From source In context.EvremexBaseRegional
                            From sourceFormule In context.EvremexFormuleRegional
                            Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application AndAlso
                                  source.Code_evremex_base_regional = sourceFormule.Code_evremex_base_regional AndAlso
                                  source.Code_region = CODE_REGION_BASE AndAlso
                                  source.Code_region = sourceFormule.Code_region
                            Select source Distinct Order By source.Ordre_affichage).ToList()
                End Using
                Return DbContextToModel(dbList)
            Catch e As Exception
                Logger.ErrorMessage(e, MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function

        Public Function GetBaseByCode(ByVal codeBase As Integer) As Model.Base Implements IBaseRepository.GetBaseByCode
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbContext As EvremexBaseRegional
                Using context As New EvremexDataContext
                    ' SingleOrDefault gives Nothing when no row matches, but throws when several
                    ' do; that exception is caught below and also yields Nothing.
                    dbContext = (From source In context.EvremexBaseRegional
                                 Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application AndAlso
                                       source.Code_evremex_base_regional = codeBase AndAlso
                                       source.Code_region = CODE_REGION_BASE
                                 Select source).SingleOrDefault()
                End Using

                ' A missing row passes through the mapper as Nothing.
                Return DbContextToModel(dbContext)
            Catch e As Exception
                Logger.ErrorMessage(e, MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A base counts as deletable only when no regional formula of this application and region
        ''' refers to its code.
        ''' </summary>
        Public Function IsBaseSupprimable(ByVal codeBase As Integer) As Boolean Implements IBaseRepository.IsBaseSupprimable
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbContext As EvremexFormuleRegional
                Using context As New EvremexDataContext
                    ' FirstOrDefault is enough because only the existence of one referencing
                    ' formula matters.
                    dbContext = (From source In context.EvremexFormuleRegional
                                 Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application AndAlso
                                       source.Code_evremex_base_regional = codeBase AndAlso
                                       source.Code_region = CODE_REGION_BASE
                                 Select source).FirstOrDefault()
                End Using
                If IsNothing(dbContext) Then
                    Return True
                Else
                    Return False
                End If
            Catch e As Exception
                Logger.ErrorMessage(e, MethodBase.GetCurrentMethod)
                ' A query failure returns False, so an error blocks deletion instead of allowing
                ' it.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies only Code, Nom and OrdreAffichage; a Nothing row gives a Nothing model.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbContext As EvremexBaseRegional) As Model.Base
            If Not IsNothing(dbContext) Then
                Return New Model.Base With {.Code = dbContext.Code_evremex_base_regional,
                                            .Nom = dbContext.Nom,
                                            .OrdreAffichage = dbContext.Ordre_affichage
                                           }
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Keeps the input order, which is the Ordre_affichage order set by the queries; a Nothing
        ''' list gives Nothing.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexBaseRegional)) As List(Of Model.Base)
            If Not IsNothing(dbcontext) Then
                Dim result As New List(Of Model.Base)
                For Each element As EvremexBaseRegional In dbcontext
                    result.Add(DbContextToModel(element))
                Next
                Return result
            Else
                Return Nothing
            End If
        End Function

    End Class
End Namespace
