' Reads packaging rows from the data context, limited to the current application's code, and turns
' them into Conditionnement model objects through the two DbContextToModel overloads. Each public
' query opens its own context, loads its results before the context is disposed, and maps them
' afterwards. Any exception is logged and turned into a Nothing result, so callers cannot tell a
' failure from an absent record.
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.DAO

Namespace Evremex.Repository
    Public Class ConditionnementMondialRepository : Implements IConditionnementRepository

        Public Function GetListeConditionnement() As System.Collections.Generic.List(Of LansaTro.Evremex.Model.Conditionnement) Implements LansaTro.Evremex.Repository.IConditionnementRepository.GetListeConditionnement
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim listCondi As List(Of EvremexConditionnement)
                Using dbContext As New EvremexDataContext
                    ' The database sorts the visible rows by Nom, then the second OrderBy runs in
                    ' memory on NomTraduction; since LINQ's OrderBy is stable, rows with equal
                    ' NomTraduction keep their Nom order.
                    listCondi = (From source In dbContext.EvremexConditionnement _
                                 Where source.Affiche And _
                                       source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                Select source Order By source.Nom).ToList.OrderBy(Function(x) x.NomTraduction).ToList
                End Using

                ' An empty query result gives an empty list, not Nothing.
                Return DbContextToModel(listCondi)
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        Public Function GetConditionnementByCode(ByVal codeConditionnement As Integer) As Conditionnement Implements IConditionnementRepository.GetConditionnementByCode
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim condi As EvremexConditionnement
                Using dbContext As New EvremexDataContext
                    ' SingleOrDefault yields Nothing when no row matches, and the mapper passes
                    ' that through; two matching rows raise an exception, caught below, so the
                    ' method also returns Nothing then. Unlike the list query, rows with Affiche
                    ' false are found too.
                    condi = (From source In dbContext.EvremexConditionnement _
                             Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
                                   source.Code_evremex_conditionnement = codeConditionnement _
                             Select source).SingleOrDefault
                End Using

                Return DbContextToModel(condi)
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Copies only the code, name, print name, display flag and volume; a Nothing row maps to
        ''' Nothing.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbContext As EvremexConditionnement) As Conditionnement
            If Not IsNothing(dbContext) Then
                Return New Conditionnement With {.Code = dbContext.Code_evremex_conditionnement, _
                                                 .Nom = dbContext.Nom, _
                                                 .NomImpression = dbContext.Nom_impression, _
                                                 .Affiche = dbContext.Affiche, _
                                                 .Volume = dbContext.Volume}
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' A Nothing list gives Nothing; otherwise each element is mapped one by one, keeping the
        ''' input order.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexConditionnement)) As List(Of Conditionnement)
            Dim listEvremexConditionnement As List(Of Conditionnement)
            If Not IsNothing(dbcontext) Then
                listEvremexConditionnement = New List(Of Conditionnement)
                For Each elem As EvremexConditionnement In dbcontext
                    listEvremexConditionnement.Add(DbContextToModel(elem))
                Next
                Return listEvremexConditionnement
            Else
                Return Nothing
            End If
        End Function

    End Class
End Namespace
