' Reads calculation actions, their production, region and technician links, and the productions
' they use from the shared LINQ to SQL context Declarations.db. Most queries join a link table
' with ActionCalculapplicationadelor on Code_action_calcul and keep rows whose
' Code_application_jalvelio equals GestionInterfaces.ApplicationJalveLio.Code_application, so
' results depend on that current application being set first. Each method logs its own name on
' entry. Sorting is done in memory after ToList. All but the last method log an exception and
' return Nothing instead of throwing.
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Reflection

Public Class ActionCalculRepository

    'Retourne la Liste Des Elements dans La Table Bdd
    Public Shared ReadOnly Property GetListeElements As IList
        Get
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
            Try
                'La Table des actions calculs
                Dim tableApps = Declarations.db.ActionCalculProduction

                'liste des id des actions de calcul utilisées
                Dim idActions = (From source In tableApps, appJalvelio In db.ActionCalculapplicationadelor
                                 Where appJalvelio.Code_action_calcul = source.Code_action_calcul And appJalvelio.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                 Select source.Code_action_calcul).Distinct.ToList

                ' idActions is already a materialized list, so Contains becomes a SQL IN over
                ' those ids and this runs as a second query.
                Dim query2 = From source In Declarations.db.ActionCalcul
                             Where idActions.Contains(source.Code_action_calcul)
                             Select source

                ' OrderBy after ToList sorts the loaded objects in memory, so NomTraduction is
                ' read on each object rather than in SQL.
                Return query2.ToList.OrderBy(Function(x) x.NomTraduction).ToList
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                ' On any failure callers receive Nothing, not an empty list, so they must test for
                ' it before iterating.
                Return Nothing
            End Try
        End Get
    End Property

    'Retourne la liste des productions utilisées par les actions de calcul
    Friend Shared Function GetListeProductionsUtilise() As List(Of Production)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            'La Table des actions calculs
            Dim tableApps = Declarations.db.ActionCalculProduction

            'liste des id des productions utilisées
            Dim idActions = (From source In tableApps, appJalvelio In db.ActionCalculapplicationadelor
                             Where appJalvelio.Code_action_calcul = source.Code_action_calcul And appJalvelio.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                             Select source.Code_production).Distinct.ToList

            ' Distinct on the production codes above means a production used by several enabled
            ' actions still appears once here.
            Dim query2 = From source In Declarations.db.Production
                         Where idActions.Contains(source.Code_production)
                         Select source

            ' Sorts by workshop name, then by code: two productions in the same workshop with
            ' codes 7 and 3 come out as 3 then 7.
            Return query2.ToList.OrderBy(Function(x) x.AtelierX.NomTraduction).ThenBy(Function(x) x.Code_production).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetListeElementsParProduction() As List(Of ActionCalculProduction)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim tableApps = Declarations.db.ActionCalculProduction
            ' There is no Distinct here, so a link row is returned once for each
            ' ActionCalculapplicationadelor row matching its action and the current application.
            Dim query2 = From source In tableApps, appJalvelio In db.ActionCalculapplicationadelor
                         Where appJalvelio.Code_action_calcul = source.Code_action_calcul And appJalvelio.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                         Select source

            ' Sort keys are read through the ActionCalculX and ProductionX navigation properties
            ' on the loaded rows: action name, then workshop name, then production code.
            Return query2.ToList.OrderBy(Function(x) x.ActionCalculX.NomTraduction).ThenBy(Function(x) x.ProductionX.AtelierX.NomTraduction).ThenBy(Function(x) x.Code_production).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetListeElementsByRegion(codeRegion As Integer) As List(Of ActionCalculRegion)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try

            'La Table des actions calculs
            Dim tableApps = Declarations.db.ActionCalculRegion
            ' The region filter sits in the same Where as the application filter, so a row must
            ' satisfy both.
            Dim query2 = From source In tableApps, appJalvelio In db.ActionCalculapplicationadelor
                         Where appJalvelio.Code_action_calcul = source.Code_action_calcul And appJalvelio.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_region = codeRegion
                         Select source

            Return query2.ToList

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    Friend Shared Function GetListeElementsByTechnicien(codeTechnicien As Integer, codeRegion As Integer) As List(Of ActionCalculTechnicien)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try

            'La Table des actions calculs
            Dim tableApps = Declarations.db.ActionCalculTechnicien
            ' Unlike the other queries, this one does not join the application table; only
            ' technician and region must both match.
            Dim query2 = From source In tableApps
                         Where source.Code_technicien = codeTechnicien And source.Code_region = codeRegion
                         Select source


            Return query2.ToList


        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The calculation actions linked to a production and enabled for the current application.
    ''' </summary>
    Friend Shared Function GetListeActionCalculByProduction(codeProduction As Integer) As List(Of ActionCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' This method has no Try block, so query errors reach the caller, and without Distinct an
        ' action can appear more than once.
        Dim query = From source In Declarations.db.ActionCalculProduction, appJalvelio In db.ActionCalculapplicationadelor
                    Where source.Code_production = codeProduction And appJalvelio.Code_action_calcul = source.Code_action_calcul And appJalvelio.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                    Select source.ActionCalculX
        Return query.ToList
    End Function
End Class
