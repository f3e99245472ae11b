' Reads and rewrites the links between an eleveur code and productions, scoped by a user code and
' a region code. The read methods give an empty list on any exception.
' GetListeProductionsByAtelier builds on GetListeProductionEleveurByAtelier. Saving is a replace:
' SauvegarderListeProductionEleveur first has SupprimerProductionEleveur delete and submit every
' existing link for the same three codes, then queues and submits one insert per kept production.
Imports System.Collections.Generic
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq.Mapping
Imports System.Linq
Imports System.Windows

Public Class ProductionEleveurRepository

    Public Shared Function GetListeProductionsByAtelier(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer) As List(Of Production)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim listeProductionEleveur = GetListeProductionEleveurByAtelier(codeEleveur, codeAtelier)
            ' Projects each link to its ProductionX and sorts by Code_production, replacing the
            ' NomTraduction order set by the called method.
            Dim listeProductions = (From source In listeProductionEleveur Select source.ProductionX).OrderBy(Function(ProductionX) ProductionX.Code_production).ToList
            Return listeProductions
        Catch ex As Exception
            ' This failure is not logged, so callers cannot tell an error from an atelier with no
            ' productions.
            Return New List(Of Production)
        End Try

    End Function

    Public Shared Function GetListeProductionEleveurByAtelier(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer) As List(Of ProductionEleveur)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' User and region come from CODE_TECHNICIEN_BASE and CODE_REGION_BASE, not from
            ' parameters. Distinct runs in the query, and the NomTraduction sort then runs in
            ' memory on the materialised list.
            Dim resultQuery = (From source In db.ProductionEleveur Where source.Code_eleveur = codeEleveur And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE And source.ProductionX.Code_atelier = codeAtelier).Distinct.ToList
            Dim listeProductionEleveur = resultQuery.OrderBy(Function(x) x.ProductionX.NomTraduction).ToList
            Return listeProductionEleveur
        Catch ex As Exception
            Return New List(Of ProductionEleveur)
        End Try

    End Function

    Public Shared Function GetListeProductionEleveur(ByVal codeEleveur As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As List(Of ProductionEleveur)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim resultQuery = (From source In db.ProductionEleveur Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser).Distinct.ToList
            Dim listeProductionEleveur = resultQuery.OrderBy(Function(x) x.ProductionX.NomTraduction).ToList
            Return listeProductionEleveur
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of ProductionEleveur)
        End Try

    End Function

    '---------------------------PRODUCTION DE L'ELEVEUR------------------
    Public Shared Function SupprimerProductionEleveur(ByVal codeEleveur As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' Deletion is only queued here and happens at SubmitChanges. True means the submit did
            ' not throw, so zero matching rows still returns True.
            db.ProductionEleveur.DeleteAllOnSubmit((From source In db.ProductionEleveur Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser))
            db.SubmitChanges()
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try

    End Function

    Public Shared Sub SauvegarderListeProductionEleveur(ByVal listeProductionEleveur As List(Of Production), ByVal codeEleveur As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If SupprimerProductionEleveur(codeEleveur, codeUser, codeRegionUser) Then
            ' This check runs after the delete was already submitted, so passing Nothing leaves
            ' the eleveur with no productions for this user and region.
            If IsNothing(listeProductionEleveur) Then Return
            For Each ProductionX In listeProductionEleveur
                ' And evaluates both sides. A row with Statut 1 is created only for a production
                ' that is both selected and Visible, so a collapsed or hidden selection is
                ' dropped.
                If ProductionX.Etat.EstSelectionne And ProductionX.Etat.Visible = Visibility.Visible Then
                    Dim ProductionEleveur As New ProductionEleveur With {.Code_eleveur = codeEleveur, .Code_user = codeUser, .Code_production = ProductionX.Code_production, .Code_region_user = codeRegionUser, .Statut = 1}
                    db.ProductionEleveur.InsertOnSubmit(ProductionEleveur)
                End If
            Next

            Try
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ' GestionBase.DiscardInsertsAndDeletes runs before the exception is rethrown. The
                ' old links were already removed by the earlier submit and stay removed.
                GestionBase.DiscardInsertsAndDeletes()
                Throw
            End Try
        Else
            ' Reached when SupprimerProductionEleveur returned False, after it logged the cause.
            Throw New System.InvalidOperationException("La suppression des productions de l'éleveur a échoué.")
        End If

    End Sub

End Class
