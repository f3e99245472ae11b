' Reads and saves regions and the tables that link a region to countries, workshops,
' presentations, regional modules, calculation actions and technicians, all through the shared
' LINQ to SQL context db. Readers query db and turn the rows into lists; most of them sort in
' memory by NomTraduction. Most readers catch any exception, log it and return Nothing, so callers
' must test for Nothing; GetListePaysByRegion returns an empty list instead, and the last two
' functions let exceptions through. Each Sauvegarder method first opens a transaction through
' GestionBase.DebuterTransaction, then calls its matching Supprimer method, which submits the
' deletion of the region's old link rows at once. It then queues one new row per item and submits
' and commits them together, so the saved list replaces the old one rather than adding to it.
Imports System.Data.Linq
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Windows

Public Class RegionRepository

#Region "Methodes"
    ''' <summary>
    ''' With afficheObsolete True every region is returned; with False only regions whose Obsolete
    ''' is null or False. The first ToList runs the query, so the ordering by NomTraduction happens
    ''' in memory on the loaded rows, not in SQL. On any failure the result is Nothing, not an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetListeElements(afficheObsolete As Boolean) As List(Of Region)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            If afficheObsolete Then
                Return (From prod In db.Region
               Select prod).ToList.OrderBy(Function(x) x.NomTraduction).ToList()
            Else
                ' A null Obsolete counts as not obsolete: Not HasValue is True for it, so the row
                ' is kept even though the comparison with False gives no value.
                Return (From prod In db.Region
              Where Not prod.Obsolete.HasValue Or prod.Obsolete = False
              Select prod).ToList.OrderBy(Function(x) x.NomTraduction).ToList()
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' SingleOrDefault gives Nothing when no region has this code. It throws when two regions share
    ''' it, and the Catch also turns that into Nothing, so a caller cannot tell a missing region
    ''' from a duplicated one.
    ''' </summary>
    Public Shared Function GetElementByCode(codeRegion As Integer) As Region
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Return (From source In db.Region
                    Where source.Code_region = codeRegion
                    Select source).SingleOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeElementsByPays(codePays As Integer) As List(Of Region)
        ' Logs the call through GestionApplication.EcritLog with the RegionModel type name, not
        ' through Logger like the other methods here.
        GestionApplication.EcritLog(New RegionModel().GetType().Name & ":" & MethodInfo.GetCurrentMethod().Name)
        Try
            ' Cross join of Region and PaysRegion, kept only where the codes match, the link is
            ' for codePays and the region is not obsolete. A region linked twice to the same
            ' country appears twice in the result.
            Return (From prod In db.Region
                    From pr In db.PaysRegion
                    Where prod.Code_region = pr.Code_region And pr.Code_pays = codePays And (Not prod.Obsolete.HasValue Or prod.Obsolete = False)
                   Select prod).ToList.OrderBy(Function(x) x.NomTraduction).ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetTechniciensActives(codeRegion As Integer) As List(Of Technicien)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Returns the linked technicians whose Inactif is False, unsorted. A technician with
            ' two RegionTechnicien rows for this region is returned twice.
            Return (From source In db.Region
                    From tr In db.RegionTechnicien
                    Where source.Code_region = codeRegion And source.Code_region = tr.Code_region And tr.TechnicienX.Inactif = False
                    Select tr.TechnicienX).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the link rows, not the countries, ordered in memory by the linked country's
    ''' NomTraduction.
    ''' </summary>
    Public Shared Function GetListeElementsByRegion(codeRegion As Integer) As List(Of PaysRegion)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Return (From source In db.PaysRegion
                   Where source.Code_region = codeRegion
                   Select source).ToList.OrderBy(Function(x) x.PaysX.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetListeElementsByRegion, but ordered by the linked workshop's
    ''' NomTraduction.
    ''' </summary>
    Friend Shared Function GetListeAteliersByRegion(codeRegion As Integer) As List(Of AtelierRegion)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Return (From source In db.AtelierRegion
                   Where source.Code_region = codeRegion
                   Select source).ToList.OrderBy(Function(x) x.AtelierX.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns inactive links as well as active ones, unsorted; callers must check Inactif
    ''' themselves.
    ''' </summary>
    Friend Shared Function GetListePresentationsByRegion(codeRegion As Integer) As List(Of PresentationRegion)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Return (From source In db.PresentationRegion
                   Where source.Code_region = codeRegion
                   Select source).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetListeModulesByRegion(codeRegion As Integer) As List(Of ModuleRegionalRegion)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Return (From source In db.ModuleRegionalRegion
                   Where source.Code_region = codeRegion
                   Select source).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the region was inserted and False on any failure, after logging it.
    ''' </summary>
    Friend Shared Function AjouterElement(regionSource As Region) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' **** récupére les données sur le responsable     
            regionSource.ResponsableX = (From source In db.Technicien Where source.Code_technicien = regionSource.Code_technicien_responsable
                                             Select source).FirstOrDefault()
            ' ResponsableX was set from Code_technicien_responsable just before, so the
            ' association saved with the region matches the code. It is Nothing when no technician
            ' has that code.
            db.Region.InsertOnSubmit(regionSource)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ' db is shared, so a region whose insert failed would be sent again by the next
            ' SubmitChanges from anywhere. Calling DeleteOnSubmit on a pending insert takes it
            ' back out of the change set.
            If db.GetChangeSet().Inserts.Contains(regionSource) Then db.Region.DeleteOnSubmit(regionSource)
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects regionSource to be already tracked by db. SubmitChanges then sends its edits
    ''' together with any other change the context holds. Unlike AjouterElement, nothing is removed
    ''' from the change set on failure.
    ''' </summary>
    Friend Shared Function ModifierElement(regionSource As Region) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' **** récupére les données sur le responsable     
            regionSource.ResponsableX = (From source In db.Technicien Where source.Code_technicien = regionSource.Code_technicien_responsable
                                         Select source).FirstOrDefault()
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    Friend Shared Sub SauvegarderListePays(codeRegion As Integer, listePays As List(Of Pays))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim connexionOuverteIci As Boolean = False
        Try
            ' True only when this call opened the connection. The Finally passes it on so
            ' FinirTransaction closes only what this call opened.
            connexionOuverteIci = GestionBase.DebuterTransaction()
            ' The old links are removed first so that the list replaces them instead of adding
            ' duplicate rows. That deletion is sent by its own SubmitChanges before any insert is
            ' queued, inside the same transaction as the inserts.
            SupprimerPays(codeRegion)
            ' SupprimerPays logs and swallows its own errors, so a failed delete is noticed only
            ' by its PaysRegion deletions still waiting in the change set. Throwing here stops new
            ' links from being queued on top of old rows that are still there.
            If db.GetChangeSet().Deletes.OfType(Of PaysRegion)().Any() Then
                Throw New InvalidOperationException("Les liens pays de la région n'ont pas été supprimés.")
            End If
            For Each dataXPays As Pays In listePays
                ' Only countries both visible and selected get a link. Unlike the other lists, no
                ' inactive row is written for the rest. For example, with one hidden, one
                ' unselected and one selected country, a single PaysRegion row is inserted.
                If dataXPays.Etat.Visible = Visibility.Visible And dataXPays.Etat.EstSelectionne = True Then
                    db.PaysRegion.InsertOnSubmit(New PaysRegion() With {.Code_region = codeRegion,
                                            .Code_pays = dataXPays.Code_pays,
                                            .Statut = 1})
                End If
            Next
            db.SubmitChanges()
            ' Commits the deletion already submitted by SupprimerPays together with these inserts,
            ' as they share the transaction.
            db.Transaction.Commit()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' Discards the queued inserts and deletes so that a later SubmitChanges on the shared
            ' context does not send them. The Commit is skipped in this case.
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the region's country links, marks all of them for deletion and submits at once. Errors
    ''' are only logged, so the caller sees no failure, and the marked deletions stay pending.
    ''' </summary>
    Friend Shared Sub SupprimerPays(codeRegion As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            db.PaysRegion.DeleteAllOnSubmit(From crit In db.PaysRegion
            Where crit.Code_region = codeRegion
            Select crit)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Friend Shared Sub SauvegarderListePresentations(codeRegion As Integer, listePresentations As List(Of Presentation))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = GestionBase.DebuterTransaction()
            ' No change-set check follows this call, unlike SauvegarderListePays, so the inserts
            ' are queued even if the deletion failed.
            SupprimerPresentations(codeRegion)
            For Each data As Presentation In listePresentations
                ' Every presentation in the list gets a row; the flags only choose Inactif. For
                ' example, a hidden but selected presentation is stored with Inactif True, and a
                ' visible, selected one with Inactif False.
                If data.Etat.Visible = Visibility.Visible And data.Etat.EstSelectionne = True Then
                    db.PresentationRegion.InsertOnSubmit(New PresentationRegion() With {.Code_region = codeRegion,
                                           .Code_presentation = data.Code_presentation,
                                            .Inactif = False,
                                           .Statut = 1})
                Else
                    db.PresentationRegion.InsertOnSubmit(New PresentationRegion() With {.Code_region = codeRegion,
                                           .Code_presentation = data.Code_presentation,
                                            .Inactif = True,
                                           .Statut = 1})
                End If
            Next
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as SupprimerPays, for presentation links: errors are logged and swallowed, and
    ''' pending deletions remain.
    ''' </summary>
    Friend Shared Sub SupprimerPresentations(codeRegion As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            db.PresentationRegion.DeleteAllOnSubmit(From crit In db.PresentationRegion
            Where crit.Code_region = codeRegion
            Select crit)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Friend Shared Sub SauvegarderListeAteliers(codeRegion As Integer, listeAteliers As List(Of Atelier))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = GestionBase.DebuterTransaction()
            SupprimerAteliers(codeRegion)
            For Each data As Atelier In listeAteliers
                ' Like the presentations, every workshop is written. It is active only when it is
                ' both visible and selected, and inactive otherwise.
                If data.Etat.Visible = Visibility.Visible And data.Etat.EstSelectionne = True Then
                    db.AtelierRegion.InsertOnSubmit(New AtelierRegion() With {.Code_region = codeRegion,
                                           .Code_atelier = data.Code_atelier,
                                                        .Inactif = False,
                                           .Statut = 1})
                Else
                    db.AtelierRegion.InsertOnSubmit(New AtelierRegion() With {.Code_region = codeRegion,
                                           .Code_atelier = data.Code_atelier,
                                            .Inactif = True,
                                           .Statut = 1})
                End If

            Next
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as SupprimerPays, for workshop links.
    ''' </summary>
    Friend Shared Sub SupprimerAteliers(codeRegion As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            db.AtelierRegion.DeleteAllOnSubmit(From crit In db.AtelierRegion
            Where crit.Code_region = codeRegion
            Select crit)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Friend Shared Sub SauvegarderListeActionsCalcul(codeRegion As Integer, listeProductions As List(Of Production))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = GestionBase.DebuterTransaction()
            SupprimerActionsCalcul(codeRegion)
            ' Writes one row per calculation action of each production, keyed by both codes. Only
            ' the production's visibility is checked, not whether it is selected.
            For Each dataXProduction As Production In listeProductions
                For Each dataXActionCalcul As ActionCalcul In dataXProduction.ListeActionsCalcul
                    ' Active only when the action is visible and selected and its production is
                    ' visible. For example, a selected, visible action under a hidden production
                    ' is stored with Inactif True.
                    If dataXActionCalcul.Etat.Visible = Visibility.Visible _
                        And dataXActionCalcul.Etat.EstSelectionne = True _
                        And dataXProduction.Etat.Visible = Visibility.Visible Then
                        db.ActionCalculRegion.InsertOnSubmit(New ActionCalculRegion() With {.Code_region = codeRegion,
                                               .Code_action_calcul = dataXActionCalcul.Code_action_calcul,
                                            .Code_production = dataXProduction.Code_production,
                                            .Inactif = False,
                                               .Statut = 1})
                    Else
                        db.ActionCalculRegion.InsertOnSubmit(New ActionCalculRegion() With {.Code_region = codeRegion,
                                              .Code_action_calcul = dataXActionCalcul.Code_action_calcul,
                                           .Code_production = dataXProduction.Code_production,
                                           .Inactif = True,
                                              .Statut = 1})
                    End If
                Next
            Next
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other readers, a failure returns an empty list, so callers never get Nothing.
    ''' Countries come back unsorted, once per link row.
    ''' </summary>
    Friend Shared Function GetListePaysByRegion(code_region As Integer) As List(Of Pays)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Return (From source In db.PaysRegion
                    Where source.Code_region = code_region
                    Select source.PaysX).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return New List(Of Pays)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as SupprimerPays, for calculation-action links. It is called by
    ''' SauvegarderListeActionsCalcul inside its transaction.
    ''' </summary>
    Friend Shared Sub SupprimerActionsCalcul(codeRegion As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            db.ActionCalculRegion.DeleteAllOnSubmit(From crit In db.ActionCalculRegion
            Where crit.Code_region = codeRegion
            Select crit)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region


    ''' <summary>The regions whose manager is this technician.</summary>
    Public Shared Function GetListeRegionsTechnicienResponsable(codeTechnicien As Integer) As List(Of Region)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' No Try here, so a database error reaches the caller instead of turning into Nothing.
        Return (From source In db.Region Where source.Code_technicien_responsable = codeTechnicien Select source).ToList()
    End Function

    ''' <summary>The regions this technician is linked to, once per RegionTechnicien row.</summary>
    Public Shared Function GetListeRegionsTechnicienDisponible(codeTechnicien As Integer) As List(Of Region)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Also without Try. Each link row yields its RegionX, so the order and any repeats follow
        ' the RegionTechnicien rows.
        Return (From tr In db.RegionTechnicien Where tr.Code_technicien = codeTechnicien Select tr.RegionX).ToList()
    End Function

End Class
