' Reads base records through a LINQ to SQL data context, always limited to the current
' application's code, and turns them into model objects. Each public method opens its own
' short-lived context and materializes its query before the context is disposed. The rows then go
' to the private DbContextToModel overloads. A lookup in the formula table decides which bases are
' in use and whether one may be deleted. Every method logs its entry, and on any exception it logs
' the error and returns Nothing or False instead of throwing.
Imports System.Data.Linq
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model


Namespace Evremex.Repository
    Public Class BaseMondialRepository
        Implements IBaseRepository


        ''' <summary>
        ''' Charge la liste des bases
        ''' </summary>
        Public Function GetListeBases() As System.Collections.Generic.List(Of Model.Base) Implements IBaseRepository.GetListeBases
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try


                Dim result As List(Of DAO.EvremexBase)
                Using dataContext As New EvremexDataContext()
                    ' Query the database and generate linq to sql object
                    Dim resultDb = From source In dataContext.EvremexBase Where _
                        source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                        Order By source.Ordre_affichage Select source
                    ' ToList runs the deferred query here, while the context is still open;
                    ' enumerating the query after End Using would hit a disposed context.
                    result = resultDb.ToList
                End Using

                ' Convert To Model
                Return DbContextToModel(result)

            Catch ex As Exception
                ' The exception is swallowed, so callers get Nothing and must check for it rather
                ' than catch an error.
                Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
                GetListeBases = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Renvoie uniquement les bases utilisees dans les formules
        ''' </summary>
        Public Function GetListeBasesUtilise() As System.Collections.Generic.List(Of Model.Base) Implements IBaseRepository.GetListeBasesUtilise
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Dim result As List(Of DAO.EvremexBase)
                Using dataContext As New EvremexDataContext()
                    ' The two sources form a cross join narrowed by matching base code, so a base
                    ' used by three formulas yields three rows; Distinct collapses them to one
                    ' before sorting by display order, and bases with no formula drop out.
                    Dim resultDb = From source In dataContext.EvremexBase, sourceFormule In dataContext.EvremexFormule Where _
                                source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                AndAlso source.Code_evremex_base = sourceFormule.Code_evremex_base _
                                Select source Distinct Order By source.Ordre_affichage
                    ' Convert Linq Query To captureList
                    result = resultDb.ToList()
                End Using

                Return DbContextToModel(result)

            Catch ex As Exception
                Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
                GetListeBasesUtilise = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Charge une base par son CodeInterne
        ''' </summary>
        Public Function GetBaseByCode(codeBase As Integer) As Model.Base Implements IBaseRepository.GetBaseByCode
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try

                Dim result As DAO.EvremexBase
                ' SingleOrDefault gives Nothing when no row matches, and DbContextToModel passes
                ' that through; more than one match throws, lands in the Catch, and the caller
                ' again gets Nothing.
                Using dataContext As New EvremexDataContext()
                    ' Query the database and generate linq to sql object
                    Dim resultDb = From source In dataContext.EvremexBase Where _
                        source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application AndAlso _
                        source.Code_evremex_base = codeBase Select source
                    ' Convert Linq Query To evremex Object
                    result = resultDb.SingleOrDefault
                End Using

                ' Convert To Model
                Return DbContextToModel(result)

            Catch ex As Exception
                Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
                GetBaseByCode = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Retourne true si la base peut etre supprimee, false sinon (si elle est utilisee dans une formule)
        ''' </summary>
        Public Function IsBaseSupprimable(codeBase As Integer) As Boolean Implements IBaseRepository.IsBaseSupprimable
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Dim result As DAO.EvremexFormule
                Using dataContext As New EvremexDataContext()
                    ' Only existence matters, so FirstOrDefault stops at the first formula
                    ' referencing the base.
                    Dim resultDb = From source In dataContext.EvremexFormule Where _
                        source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application AndAlso _
                        source.Code_evremex_base = codeBase Select source
                    ' Convert Linq Query To evremex Object
                    result = resultDb.FirstOrDefault()
                End Using

                If IsNothing(result) Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
                ' A failed lookup answers False, so an error blocks deletion rather than allowing
                ' it.
                IsBaseSupprimable = False
            End Try

        End Function

#Region "GestionDAO"
        ''' <summary>
        ''' Maps one row to the model by copying its code, name and display order; a Nothing row
        ''' gives Nothing.
        ''' </summary>
        Private Function DbContextToModel(dbContext As DAO.EvremexBase) As Model.Base
            If Not IsNothing(dbContext) Then
                Return New Model.Base With { _
                    .Code = dbContext.Code_evremex_base, _
                    .Nom = dbContext.Nom, _
                    .OrdreAffichage = dbContext.Ordre_affichage
                    }
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Converts row by row and keeps the query's order; Nothing input gives Nothing, and an
        ''' empty list gives an empty list.
        ''' </summary>
        Private Function DbContextToModel(dbcontext As List(Of DAO.EvremexBase)) As List(Of Model.Base)
            If Not IsNothing(dbcontext) Then
                Dim result = New List(Of Model.Base)
                For Each dbc In dbcontext
                    result.Add(DbContextToModel(dbc))
                Next
                Return result
            Else
                Return Nothing
            End If
        End Function


#End Region

    End Class
End Namespace
