' Reads the links between parameters and workshops from either side, and rewrites the whole set of
' workshop links for one parameter. The read methods return Nothing on failure, not an empty list.
' The save opens a transaction through DebuterTransaction and deletes the old links through
' SupprimerAteliers. It then inserts one link per selected workshop and commits, rolling back on
' error. FinirTransaction always runs last. SupprimerAteliers can also be called on its own,
' outside any transaction.
Namespace BaseRepository
Public Class ParametreAtelierRepository

#Region "Lecture"

    ''' <summary>
    ''' Récupère dans la base locale la liste des paramètres à saisir pour un atelier
    ''' </summary>
    Public Shared Function GetListeElementsByCodeAtelier(codeAtelier As Integer) As List(Of ParametreAtelier)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' On failure this returns Nothing rather than an empty list, so callers must test for
        ' Nothing before iterating. The same holds for the lookup by parameter below.
        Try
            Dim items = (From paramAt In db.ParametreAtelier _
                         Where paramAt.Code_atelier = codeAtelier _
                         Select paramAt).ToList
            Return items
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Récupère dans la base locale la liste des ateliers qui concernent un paramètre
    ''' </summary>
    Public Shared Function GetListeElementsByCodeParametre(codeParametre As Integer) As List(Of ParametreAtelier)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim items = (From paramAt In db.ParametreAtelier _
                         Where paramAt.Code_parametre = codeParametre _
                         Select paramAt).ToList
            Return items
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Mise à Jour"

    ''' <summary>
    ''' Only workshops whose Etat.EstSelectionne is true get a link. For example, with three
    ''' workshops of which two are selected, all previous links of the parameter are removed and
    ''' exactly two new rows are inserted, each with Statut 1.
    ''' </summary>
    Public Shared Sub SauvegarderAteliers(codeParametre As Integer, listeAteliers As List(Of Atelier))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim connexionOuverteIci As Boolean = False
        Try
            ' The returned flag is handed unchanged to FinirTransaction in the Finally block. That
            ' block runs on every exit, including the early Exit Sub below.
            connexionOuverteIci = DebuterTransaction()

            ' Old links are deleted and new ones inserted within a single transaction; nothing is
            ' inserted when the deletion fails.
            If Not SupprimerAteliers(codeParametre) Then Exit Sub

            For Each atelierCourant In listeAteliers
                If atelierCourant.Etat.EstSelectionne Then
                    db.ParametreAtelier.InsertOnSubmit(New ParametreAtelier With {.Code_parametre = codeParametre,
                                                                                  .Code_atelier = atelierCourant.Code_atelier, .Statut = 1})
                End If
            Next

            ' SupprimerAteliers has already submitted the deletion on the same context. This call
            ' submits the inserts, and Commit then makes both permanent together.
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' The Nothing check covers failures that happen while no transaction is attached to
            ' the context. Pending inserts and deletes are then discarded so that they are not
            ' sent by a later SubmitChanges on the shared db.
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every workshop link of the parameter and submits immediately. The deletion belongs
    ''' to the caller's transaction only when one is active on db. On failure it discards pending
    ''' changes and returns False instead of throwing.
    ''' </summary>
    Public Shared Function SupprimerAteliers(codeParametre As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ParametreAtelier.DeleteAllOnSubmit(From ar In db.ParametreAtelier _
                                                  Where ar.Code_parametre = codeParametre)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
