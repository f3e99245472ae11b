' Queries and rewrites RaceAtelier rows, each linking a Code_race to a Code_atelier, through the
' shared db context. The read methods log on entry, sort in memory after ToList, and return
' Nothing when any exception is caught. GetListeAteliersByRace filters the output of
' GetListeRacesUtilises, and GetListeRacesByAtelier delegates to GetListeRacesByAteliers so both
' share one query and ordering. The two Sauvegarder methods replace every link of one atelier or
' one race inside a transaction from GestionBase.DebuterTransaction, while the Supprimer methods
' delete without a transaction.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Data.Common
Imports System.Data.Linq
Imports WinSCP.Session
Imports System.Security.AccessControl
Imports System.Math
Imports WinSCP
Imports System.Xml.XPath


Public Class RaceAtelierRepository

    Public Shared Function GetListeRacesUtilises() As List(Of RaceAtelier)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' An empty list disables the restriction through the Count = 0 test below: every
            ' atelier passes. With {3, 7}, only links for ateliers 3 and 7 remain.
            Dim listeAtelDispo As List(Of Integer) = AtelierRepository.RenvoieListeAteliersDispo

            ' The join is written as a cross product with equality in Where. It keeps links whose
            ' atelier is tied to the current GestionInterfaces.ApplicationJalveLio and whose
            ' atelier has Bilan_economique_manuel set to False.
            Dim listeRaceAtelier = From raceAtel In db.RaceAtelier, app In db.AtelierApplicationJALVELIO
                                   Where app.Code_atelier = raceAtel.Code_atelier _
                                   And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                   And raceAtel.AtelierX.Bilan_economique_manuel = False _
                                   And (listeAtelDispo.Count = 0 OrElse listeAtelDispo.Contains(app.Code_atelier))
                                   Select raceAtel

            ' Ordering runs after ToList, so NomTraduction and RaceGenerique are read from the
            ' navigation properties in memory rather than translated to SQL. The order is atelier
            ' name, then RaceGenerique, then race name.
            Return listeRaceAtelier.ToList.OrderBy(Function(x) x.AtelierX.NomTraduction).ThenBy(Function(x) x.RaceX.RaceGenerique).ThenBy(Function(x) x.RaceX.NomTraduction).ToList

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' On failure callers receive Nothing, not an empty list, and must test for it.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Retourne la liste des RaceAtelier correspondant à un code d'atelier.
    ''' </summary>
    Public Shared Function GetListeRacesByAtelier(ByVal codeAtelier As Integer) As List(Of RaceAtelier)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The single code is wrapped in a one-element list.
        Return GetListeRacesByAteliers((New Integer() {codeAtelier}).ToList)

    End Function

    ''' <summary>
    ''' Retourne la liste des RaceAtelier correspondant à une liste de codes d'ateliers.
    ''' </summary>
    Public Shared Function GetListeRacesByAteliers( _
    ByVal codesAtelier As List(Of Integer)) As List(Of RaceAtelier)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' The Contains test on the list becomes a filter on Code_atelier, so an empty
            ' codesAtelier returns an empty list.
            Dim listeRaceAtelier = From raceAtel In db.RaceAtelier
                                   Where codesAtelier.Contains(raceAtel.Code_atelier)
                                   Select raceAtel

            Return listeRaceAtelier.ToList.OrderBy(Function(x) x.RaceX.RaceGenerique).ThenBy(Function(x) x.RaceX.NomTraduction).ToList

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Retourne la liste des RaceAtelier utilisés correspondant à un code de race.
    ''' </summary>
    Public Shared Function GetListeAteliersByRace(ByVal codeRace As Integer) As List(Of RaceAtelier)


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' If GetListeRacesUtilises returns Nothing, the query below throws, the Catch handles
            ' it, and this method returns Nothing as well.
            Dim listeRacesUtilises As List(Of RaceAtelier) = GetListeRacesUtilises()
            ' The filtering is done in memory, so only links that already passed the application
            ' and availability filters of GetListeRacesUtilises are returned.
            Dim listeRaceAtelier = From raceAtel In listeRacesUtilises
                                   Where raceAtel.Code_race = codeRace
                                   Select raceAtel

            Return listeRaceAtelier.ToList.OrderBy(Function(x) x.AtelierX.NomTraduction).ToList

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Renvoie vrai si la race est utilisée
    ''' </summary>
    Public Shared Function IsRaceUtilise(ByVal codeRace As Integer) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The count covers every RaceAtelier row for the race, without the application or
        ' availability filters used by GetListeRacesUtilises. There is no Try here, so database
        ' errors reach the caller.
        Dim nbRacesUtilises As Integer = ( _
        From listeatel In db.RaceAtelier Where listeatel.Code_race = codeRace _
        Select listeatel).Count

        If nbRacesUtilises > 0 Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Supprime de la table RaceAtelier les races d'un atelier donné.
    ''' </summary>
    Public Shared Sub SupprimerRaces( _
    ByVal codeAtelier As Integer)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            db.RaceAtelier.DeleteAllOnSubmit( _
                From race In db.RaceAtelier _
                Where race.Code_atelier = codeAtelier Select race)
            ' No transaction wraps this delete. On failure the error is logged and
            ' GestionBase.DiscardInsertsAndDeletes is called.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Met à jour la table RaceAtelier avec les races, pour un atelier donné.
    ''' </summary>
    Public Shared Sub SauvegarderRaces( _
    ByVal codeAtelier As Integer, ByVal listeRaces As List(Of Race))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The Boolean returned here is handed back to FinirTransaction in the Finally block, which
        ' runs on both success and failure.
        Dim connexionOuverteIci As Boolean = GestionBase.DebuterTransaction()
        Try
            ' The delete is submitted on its own before the inserts, in the same transaction, so a
            ' failed save keeps the old links.
            db.RaceAtelier.DeleteAllOnSubmit( _
                From race In db.RaceAtelier _
                Where race.Code_atelier = codeAtelier Select race)
            db.SubmitChanges()

            ' Each Race adds one row with Statut 1. An empty listeRaces leaves the atelier with no
            ' links once the transaction commits.
            For Each evt In From element1 In listeRaces Select element1
                db.RaceAtelier.InsertOnSubmit(New RaceAtelier() _
                With {.Code_atelier = codeAtelier, _
                .Code_race = evt.Code_race, _
                .Statut = 1})
            Next

            db.SubmitChanges()
            ' Commit is reached only after both SubmitChanges calls succeed.
            db.Transaction.Commit()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Rollback undoes the delete that was already submitted, so the previous links survive
            ' a failed insert.
            db.Transaction.Rollback()
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try

    End Sub

    ''' <summary>
    ''' Supprime de la table RaceAtelier les ateliers d'une race donnée.
    ''' </summary>
    Public Shared Sub SupprimerAteliers( _
    ByVal codeRace As Integer)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            db.RaceAtelier.DeleteAllOnSubmit( _
            From crit In db.RaceAtelier _
            Where crit.Code_race = codeRace Select crit)
            ' As in SupprimerRaces, this delete runs outside any transaction, and a failure is
            ' logged and followed by DiscardInsertsAndDeletes.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Met à jour la table RaceAtelier avec les ateliers, pour une race donnée.
    ''' </summary>
    Public Shared Sub SauvegarderAteliers( _
    ByVal codeRace As Integer, ByVal listeAteliers As List(Of Atelier))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim connexionOuverteIci As Boolean = GestionBase.DebuterTransaction()
        Try
            ' The delete is submitted on its own before the inserts, in the same transaction, so a
            ' failed save keeps the old links.
            db.RaceAtelier.DeleteAllOnSubmit( _
            From crit In db.RaceAtelier _
            Where crit.Code_race = codeRace Select crit)
            db.SubmitChanges()

            ' Each Atelier adds one row with Statut 1. An empty listeAteliers leaves the race with
            ' no links after commit.
            For Each evt In From element1 In listeAteliers Select element1
                db.RaceAtelier.InsertOnSubmit(New RaceAtelier() _
                With {.Code_race = codeRace, _
                .Code_atelier = evt.Code_atelier, _
                .Statut = 1})
            Next

            db.SubmitChanges()
            db.Transaction.Commit()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' The rollback restores the links removed by the earlier SubmitChanges.
            db.Transaction.Rollback()
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try

    End Sub

End Class
