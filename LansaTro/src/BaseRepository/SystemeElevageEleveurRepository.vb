Imports System.Linq.Expressions
Imports LansaTro.ModelMetier
Imports System.Data.Linq

Namespace BaseRepository
Public Class SystemeElevageEleveurRepository
    ''' <summary>
    ''' Lists the system codes linked to the breeder, matched on the full breeder key of code, user
    ''' and region. Unlike the epuisette queries, errors are logged and rethrown rather than turned
    ''' into Nothing.
    ''' </summary>
    Public Shared Function GetCodesSEByEleveur(eleveur As Eleveur) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Return (From se In db.SystemeElevageEleveur
                Where se.Code_eleveur = eleveur.Code_eleveur And
                    se.Code_user = eleveur.Code_user And
                    se.Code_region_user = eleveur.Code_region_user
                Select se.Code_systeme_elevage).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces the breeder's whole set of systems: every existing link is deleted, then one row
    ''' with Statut 1 is inserted for each wanted system. All of it runs in one transaction, and the
    ''' flag from DebuterTransaction goes back to FinirTransaction in Finally.
    ''' </summary>
    Friend Shared Sub SauvegarderListeSE(codeEleveur As Integer, codeUser As Integer, codeRegionUser As Integer,
                                         ByVal listeSE As List(Of SystemeElevage))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim connexionOuverteIci As Boolean = DebuterTransaction()
        Try
            ' SupprimerSE submits its deletions at once, but inside this transaction, so a later
            ' failure rolls them back as well.
            SupprimerSE(codeEleveur, codeUser, codeRegionUser)
            For Each se As SystemeElevage In listeSE
                ' A system that is selected but hidden is skipped and so loses its link. Only
                ' entries that are both visible and selected are kept.
                If se.Etat.Visible = Windows.Visibility.Visible And se.Etat.EstSelectionne = True Then
                    'on ajoute le système d'élevage
                    db.SystemeElevageEleveur.InsertOnSubmit(New SystemeElevageEleveur With
                                    {.Code_eleveur = codeEleveur, .Code_user = codeUser,
                                    .Code_region_user = codeRegionUser,
                                    .Code_systeme_elevage = se.Code_systeme_elevage, .Statut = 1})

                End If
            Next
            'on soumet les changements à la bdd
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            db.Transaction.Rollback()
            ' The pending inserts stay in the shared context's change set after the rollback.
            ' Marking each one for deletion cancels it, so a later SubmitChanges on db does not
            ' send them again.
            For Each ajout As SystemeElevageEleveur In db.GetChangeSet().Inserts.OfType(Of SystemeElevageEleveur)().ToList()
                db.SystemeElevageEleveur.DeleteOnSubmit(ajout)
            Next
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every link for the breeder key and submits straight away. It opens no transaction of
    ''' its own and uses whatever is current on db.
    ''' </summary>
    Friend Shared Sub SupprimerSE(codeEleveur As Integer, codeUser As Integer, codeRegionUser As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            db.SystemeElevageEleveur.DeleteAllOnSubmit(From source In db.SystemeElevageEleveur
                                                       Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And
                                                       source.Code_region_user = codeRegionUser)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Counts links to the system across all breeders, whatever their Statut. There is no Try here,
    ''' so query errors reach the caller without being logged.
    ''' </summary>
    Public Shared Function IsSEUtilise(codeSE As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cptSe As Integer = (From source In db.SystemeElevageEleveur
                                Where source.Code_systeme_elevage = codeSE).Count()

        If cptSe > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
End Namespace
