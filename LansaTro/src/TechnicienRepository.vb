' Reads and writes technicians, and the rows that link a technician to regions, workshops,
' presentations, regional modules and calculation actions, through the shared data context db.
' Each Sauvegarder method first calls its matching Supprimer method, which deletes the existing
' rows and commits them. It then queues one new row per element sent by the interface and commits
' again. Apart from the region links, these rows are written under CODE_REGION_BASE, and their
' Inactif flag comes from the element's on-screen Etat. Most methods log their own name, catch
' errors, log them and return Nothing or False, and most failed writes also discard the pending
' inserts and deletes.
Imports System.Windows

Public Class TechnicienRepository

#Region "Lecture et sauvegarde de données"

    ''' <summary>
    ''' Finds the technician whose login matches, ignoring case, and returns Nothing when none
    ''' matches or when an error is caught.
    ''' </summary>
    Public Shared Function GetElementByLogin(ByVal login As String) As Technicien
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim element As Technicien
            Dim listeElements As List(Of Technicien) = GetListeElements(True)
            ' This lookup runs over every technician in the table, whatever its application code.
            ' The fallback loop below only sees the list from GetListeElements(True), which
            ' includes inactive technicians but only application codes 0 and the current one.
            element = (From source In db.Technicien Where LCase(source.Login) = LCase(login) Select source).FirstOrDefault()
            If IsNothing(element) Then
                'Au cas où aucun login n'a été récupéré auprès de Facil, on calcule celui de chaque technicien
                listeElements = GetListeElements(True)
                ' The loop stops at the first match, so a technician listed after the match keeps
                ' a Nothing login until a later search reaches it.
                For Each tech As Technicien In listeElements
                    If Not IsNothing(tech.Login) Then
                        If LCase(tech.Login) = LCase(login) Then
                            element = tech
                            Exit For
                        End If

                    Else 'On doit calculer le login
                        Dim loginCalcule As String = TechnicienModel.RenvoieLogin(tech.NomPrenom)
                        ' CalculerLogin fills tech.Login, and the commit just after stores it. A
                        ' failed commit is only logged and the loop goes on, so the computed login
                        ' can still match in memory without having been saved.
                        tech.CalculerLogin()
                        Try
                            db.SubmitChanges()
                        Catch ex As Exception
                            GestionApplication.EcritLog(ex.Message)
                        End Try

                        ' Only the login being searched for is lowercased here, and the computed
                        ' tech.Login is compared to it as it stands.
                        If tech.Login = LCase(login) Then
                            element = tech
                            Exit For
                        End If

                    End If
                Next
            End If
            Return element

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    'Récupère toutes les régions rattachées à un technicien
    Public Shared Function GetListeRegionsByTechnicien(ByVal codeTechnicien As Integer) As List(Of RegionTechnicien)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Rows for every region code are returned, unlike the workshop and presentation
            ' queries, which keep only CODE_REGION_BASE.
            Dim listeElements As List(Of RegionTechnicien) = (From source In db.RegionTechnicien Where source.Code_technicien = codeTechnicien Select source).ToList()
            Return listeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    'Récupère tous les ateliers rattachés à un technicien
    Public Shared Function GetListeAteliersByTechnicien(ByVal codeTechnicien As Integer) As List(Of AtelierTechnicien)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Only rows under CODE_REGION_BASE are read, so SupprimerAteliersByTechnicien leaves
            ' this technician's rows for other region codes untouched.
            Dim listeElements As List(Of AtelierTechnicien) = (From source In db.AtelierTechnicien Where source.Code_technicien = codeTechnicien And source.Code_region = CODE_REGION_BASE Select source).ToList()
            Return listeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    'Récupère toutes les presentations rattachées à un technicien
    Public Shared Function GetListePresentationsByTechnicien(ByVal codeTechnicien As Integer) As List(Of PresentationTechnicien)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim listeElements As List(Of PresentationTechnicien) = (From source In db.PresentationTechnicien Where source.Code_technicien = codeTechnicien And source.Code_region = CODE_REGION_BASE Select source).ToList()
            Return listeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    'Supprime toutes les régions d'un technicien
    Public Shared Sub SupprimerRegionsByTechnicien(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' On a failed read this list is Nothing, and the failure is handled in the catch block
            ' here.
            Dim listeRegions As List(Of RegionTechnicien) = GetListeRegionsByTechnicien(codeTechnicien)
            db.RegionTechnicien.DeleteAllOnSubmit(listeRegions)
            ' The deletion is committed on its own. When SauvegarderRegions fails later, these
            ' rows are already gone from the database.
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Sauvegarde les régions envoyées par l'interface
    Public Shared Sub SauvegarderRegions(ByVal codeTechnicien As Integer, ByVal listeRegions As List(Of Region))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Its own errors are caught inside, so the inserts below are queued even if the old
            ' rows could not be deleted.
            SupprimerRegionsByTechnicien(codeTechnicien)
            For Each reg As Region In listeRegions
                'Si ni invisible ni non selectionnée => actif
                If reg.Etat.Visible = Visibility.Visible And reg.Etat.EstSelectionne Then
                    db.RegionTechnicien.InsertOnSubmit(New RegionTechnicien() With {.Code_technicien = codeTechnicien, .Code_region = reg.Code_region, .Statut = StatutEnregistrement.Ajoute})
                End If
            Next
            ' One commit writes every queued link. On failure the discard drops them all, but the
            ' deletion done above stays committed.
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Supprime tous les ateliers d'un technicien
    Public Shared Sub SupprimerAteliersByTechnicien(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeAteliers As List(Of AtelierTechnicien) = GetListeAteliersByTechnicien(codeTechnicien)
            db.AtelierTechnicien.DeleteAllOnSubmit(listeAteliers)
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Sauvegarde les ateliers envoyés par l'interface
    Public Shared Sub SauvegarderAteliers(ByVal codeTechnicien As Integer, ByVal listeAteliers As List(Of Atelier))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            SupprimerAteliersByTechnicien(codeTechnicien)
            For Each at As Atelier In listeAteliers
                'Si ni invisible ni non selectionnée => actif
                If at.Etat.Visible = Visibility.Visible And at.Etat.EstActive And at.Etat.EstSelectionne Then
                    ' Every workshop sent gets a row, so the list from the interface should hold
                    ' each workshop once, including those not chosen.
                    db.AtelierTechnicien.InsertOnSubmit(New AtelierTechnicien() With {.Code_technicien = codeTechnicien, .Code_region = CODE_REGION_BASE, .Code_atelier = at.Code_atelier, .Inactif = False, .Statut = StatutEnregistrement.Ajoute})
                Else
                    db.AtelierTechnicien.InsertOnSubmit(New AtelierTechnicien() With {.Code_technicien = codeTechnicien, .Code_region = CODE_REGION_BASE, .Code_atelier = at.Code_atelier, .Inactif = True, .Statut = StatutEnregistrement.Ajoute})
                End If
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Supprime toutes les presentations d'un technicien
    Public Shared Sub SupprimerPresentationsByTechnicien(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listePresentations As List(Of PresentationTechnicien) = GetListePresentationsByTechnicien(codeTechnicien)
            db.PresentationTechnicien.DeleteAllOnSubmit(listePresentations)
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Sauvegarde les presentations envoyés par l'interface
    Public Shared Sub SauvegarderPresentations(ByVal codeTechnicien As Integer, ByVal listePresentations As List(Of Presentation))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            SupprimerPresentationsByTechnicien(codeTechnicien)
            For Each pres As Presentation In listePresentations
                'Si ni invisible ni non selectionnée => actif
                If pres.Etat.Visible = Visibility.Visible And pres.Etat.EstActive And pres.Etat.EstSelectionne Then
                    db.PresentationTechnicien.InsertOnSubmit(New PresentationTechnicien() With {.Code_technicien = codeTechnicien, .Code_presentation = pres.Code_presentation, .Code_region = CODE_REGION_BASE, .Inactif = False, .Statut = StatutEnregistrement.Ajoute})
                Else
                    db.PresentationTechnicien.InsertOnSubmit(New PresentationTechnicien() With {.Code_technicien = codeTechnicien, .Code_presentation = pres.Code_presentation, .Code_region = CODE_REGION_BASE, .Inactif = True, .Statut = StatutEnregistrement.Ajoute})
                End If
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Supprime tous les modules d'un technicien
    Public Shared Sub SupprimerModulesByTechnicien(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The module rows come from ModuleRegionalViewModel and not from a query in this
            ' class, and the True argument is passed to it as given.
            Dim listeModules As List(Of ModuleRegionalTechnicien) = ModuleRegionalViewModel.GetListeElementsByCodeTechnicien(codeTechnicien, True)
            db.ModuleRegionalTechnicien.DeleteAllOnSubmit(listeModules)
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Sauvegarde les modules envoyés par l'interface
    Public Shared Sub SauvegarderModules(ByVal codeTechnicien As Integer, ByVal listeModules As List(Of IModuleRegionalElement))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            SupprimerModulesByTechnicien(codeTechnicien)
            ' For Each casts each IModuleRegionalElement to ModuleRegionalTechnicien. Any element
            ' of another type raises an exception there, which the catch handles by discarding the
            ' queued rows.
            For Each mod_reg As ModuleRegionalTechnicien In listeModules
                'Si ni invisible ni non selectionnée => actif
                If mod_reg.Etat.Visible = Visibility.Visible And mod_reg.Etat.EstActive And mod_reg.Etat.EstSelectionne Then
                    ' Date_application is copied from the element, so the same module can be saved
                    ' with the date it was shown with.
                    db.ModuleRegionalTechnicien.InsertOnSubmit(New ModuleRegionalTechnicien() With {.Code_technicien = codeTechnicien, .Date_application = mod_reg.Date_application, .Code_region = CODE_REGION_BASE, .Code_module_regional = mod_reg.Code_module_regional, .Inactif = False, .Statut = StatutEnregistrement.Ajoute})
                Else
                    db.ModuleRegionalTechnicien.InsertOnSubmit(New ModuleRegionalTechnicien() With {.Code_technicien = codeTechnicien, .Date_application = mod_reg.Date_application, .Code_region = CODE_REGION_BASE, .Code_module_regional = mod_reg.Code_module_regional, .Inactif = True, .Statut = StatutEnregistrement.Ajoute})
                End If
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    'Modifie afficheSolutions pour avoir toutes les solutions existantes
    Public Shared Function GetListeElements(ByVal anciens As Boolean, Optional ByVal afficheSolutions As Boolean = False) As List(Of Technicien)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Dim listeElements As List(Of Technicien)
            ' Codes 0, plus either 1 and 2 or the current application's code, form the filter. For
            ' example, with a current code of 2 and afficheSolutions False, the list is {0, 2}.
            Dim listeCodeSolutions As New List(Of Integer)
            'On ajoute le code_application_jalvelio 0 pour les données de test
            listeCodeSolutions.Add(0)
            If afficheSolutions = True Then
                listeCodeSolutions.Add(1)
                listeCodeSolutions.Add(2)
            Else
                listeCodeSolutions.Add(GestionInterfaces.ApplicationJalveLio.Code_application)
            End If

            If anciens Then
                ' Contains is applied to the technician's Code_application_jalvelio. The result is
                ' sorted by Nom.
                listeElements = (From tech In db.Technicien Where listeCodeSolutions.Contains(tech.Code_application_jalvelio) Select tech Order By tech.Nom).ToList
            Else
                ' Not applies to the whole comparison, so only technicians whose Inactif is True
                ' are left out.
                listeElements = (From tech In db.Technicien Where Not tech.Inactif = True And listeCodeSolutions.Contains(tech.Code_application_jalvelio) Select tech Order By tech.Nom).ToList
            End If

            Return listeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    'Cette fonction est spécifique à la config des comptes
    Public Shared Function GetListeElementsByRegionAdmin(ByVal anciens As Boolean, ByVal codeRegion As Integer) As List(Of Technicien)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeElements As List(Of Technicien)

            If anciens Then
                ' Technicians are reached through their RegionTechnicien rows for the region, with
                ' no filter on application code, unlike GetListeElementsByRegion.
                listeElements = (From tech In db.RegionTechnicien Where tech.Code_region = codeRegion Select tech.TechnicienX Order By TechnicienX.Nom).ToList
            Else
                listeElements = (From tech In db.RegionTechnicien Where tech.Code_region = codeRegion And Not tech.TechnicienX.Inactif = True Select tech.TechnicienX Order By TechnicienX.Nom).ToList
            End If

            Return listeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the technicians linked to the region whose application code is 0 or the current one,
    ''' sorted by Nom. When anciens is False, those flagged Inactif are left out.
    ''' </summary>
    Public Shared Function GetListeElementsByRegion(ByVal anciens As Boolean, ByVal codeRegion As Integer) As List(Of Technicien)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeElements As List(Of Technicien)

            If anciens Then
                'Filtre sur le cas des techniciens créés via JalveLio
                listeElements = (From tech In db.RegionTechnicien Where tech.Code_region = codeRegion And (tech.TechnicienX.Code_application_jalvelio = 0 Or tech.TechnicienX.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application) Select tech.TechnicienX Order By TechnicienX.Nom).ToList
            Else
                'Filtre sur le cas des techniciens créés via JalveLio
                listeElements = (From tech In db.RegionTechnicien Where tech.Code_region = codeRegion And Not tech.TechnicienX.Inactif = True And (tech.TechnicienX.Code_application_jalvelio = 0 Or tech.TechnicienX.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application) Select tech.TechnicienX Order By TechnicienX.Nom).ToList
            End If

            Return listeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters in memory on Code_pays over GetListeElements(anciens, False). If that call returns
    ''' Nothing, the query fails and this method also returns Nothing.
    ''' </summary>
    Public Shared Function GetListeElementsByPays(ByVal anciens As Boolean, ByVal codePays As Integer) As List(Of Technicien)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim listeElements As List(Of Technicien)
            Dim listeTotale As List(Of Technicien) = GetListeElements(anciens, False)
            listeElements = (From TechnicienX In listeTotale Where TechnicienX.Code_pays = codePays Select TechnicienX).ToList

            Return listeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every calculation action row for the technician. Each action of each production
    ''' sent gets one row, active or flagged Inactif.
    ''' </summary>
    Friend Shared Sub SauvegarderListeActionsCalcul(ByVal codeTechnicien As Integer, ByVal listeProductions As List(Of Production))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Leaving when the deletion failed keeps new rows from being added next to the old
            ' ones.
            If Not SupprimerActionsCalcul(codeTechnicien) Then Exit Sub

            'On parcourt chaque action calcul pour vérifier si le statut de l'action et de la prod est à activé
            'Si oui l'action est active
            'Sinon on la rend inactive
            For Each prod As Production In listeProductions
                For Each ac As ActionCalcul In prod.ListeActionsCalcul
                    ' The action must be visible and selected, and its production only visible.
                    ' For example, an action that is selected under a hidden production is saved
                    ' with Inactif = True.
                    If ac.Etat.Visible = Visibility.Visible And ac.Etat.EstSelectionne And prod.Etat.Visible = Visibility.Visible Then
                        db.ActionCalculTechnicien.InsertOnSubmit(New ActionCalculTechnicien() With {.Code_technicien = codeTechnicien, .Code_action_calcul = ac.Code_action_calcul, .Code_region = CODE_REGION_BASE, .Code_production = prod.Code_production, .Inactif = False, .Statut = StatutEnregistrement.Ajoute})
                    Else
                        db.ActionCalculTechnicien.InsertOnSubmit(New ActionCalculTechnicien() With {.Code_technicien = codeTechnicien, .Code_action_calcul = ac.Code_action_calcul, .Code_region = CODE_REGION_BASE, .Code_production = prod.Code_production, .Inactif = True, .Statut = StatutEnregistrement.Ajoute})
                    End If
                Next
            Next
            ' All rows from every production are committed together. On failure the discard drops
            ' them, while the earlier deletion stays committed.
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the deletion has been committed, which SauvegarderListeActionsCalcul
    ''' needs before it adds new rows.
    ''' </summary>
    Friend Shared Function SupprimerActionsCalcul(ByVal codeTechnicien As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' All of this technician's rows are deleted and committed at once. A failure is
            ' logged and pending inserts and deletes are discarded.
            db.ActionCalculTechnicien.DeleteAllOnSubmit(From crit In db.ActionCalculTechnicien Where crit.Code_technicien = codeTechnicien)
            db.SubmitChanges()
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

    Friend Shared Function AjouterElement(ByVal technicienSource As Technicien) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The country, language and application references are looked up from their codes
            ' before the insert, so that the new entity points to the matching records.
            technicienSource.PaysX = PaysViewModel.GetElementByCode(technicienSource.Code_pays)
            technicienSource.LangueX = LangueViewModel.GetElementByCode(technicienSource.Code_langue)
            technicienSource.SolutionX = ApplicationJalvelioRepository.GetElementByCode(technicienSource.Code_application_jalvelio)
            ' The insert and the lookups above share one try block, and any failure returns False
            ' after being logged.
            db.Technicien.InsertOnSubmit(technicienSource)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' No Attach or Insert happens here, so the technician must already be tracked by db for
    ''' SubmitChanges to write its edited fields, along with any other pending change.
    ''' </summary>
    Friend Shared Function ModifierElement(ByVal technicienSource As Technicien) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            technicienSource.PaysX = PaysViewModel.GetElementByCode(technicienSource.Code_pays)
            technicienSource.LangueX = LangueViewModel.GetElementByCode(technicienSource.Code_langue)
            technicienSource.SolutionX = ApplicationJalvelioRepository.GetElementByCode(technicienSource.Code_application_jalvelio)
            ' Each module's reference is looked up again from its code, so a code changed on
            ' screen points to the matching module before the commit.
            For Each module_regional As IModuleRegionalElement In technicienSource.ListeModules
                module_regional.ModuleRegionalX = ModuleRegionalViewModel.GetElementByCode(module_regional.Code_module_regional)
            Next
            technicienSource.SolutionX = ApplicationJalvelioRepository.GetElementByCode(technicienSource.Code_application_jalvelio)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ' Updates are rolled back first, then pending inserts and deletes, so a failed save
            ' leaves no partial change queued in db.
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    Public Shared Function GetElementByCode(ByVal code As String) As Technicien
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' FirstOrDefault returns Nothing when no technician has this code.
            Dim element As Technicien = (From source In db.Technicien Where source.Code_technicien = code Select source).FirstOrDefault()
            Return element

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>The inactive technicians, those the personal data cleaning looks at.</summary>
    Public Shared Function GetListeElementsInactifs() As List(Of Technicien)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' There is no error handling here, so a failed query reaches the caller instead of
        ' returning Nothing.
        Return (From tech In db.Technicien Where tech.Inactif = True Select tech).ToList
    End Function

    ''' <summary>The regions this technician is manager of.</summary>
    Public Shared Function RenvoieListeRegionsResponsable(ByVal codeTechnicien As Integer) As List(Of Region)
        ' Delegates to RegionRepository, without logging or error handling of its own.
        Return RegionRepository.GetListeRegionsTechnicienResponsable(codeTechnicien)
    End Function

    ''' <summary>The region's manager becomes the administrator technician (TechnicienModel.RenvoieCodeTechnicienAdministrateur).</summary>
    Public Shared Sub AttribuerRegionAAdministrateur(ByVal codeRegion As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Single throws when zero or more than one region has this code. That is caught and
            ' logged, and no manager is changed.
            Dim region = (From source In db.Region Where source.Code_region = codeRegion Select source).Single
            region.Code_technicien_responsable = TechnicienModel.RenvoieCodeTechnicienAdministrateur()
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Shared Sub SupprimerTechnicien(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Only Technicien rows with this code are queued for deletion. There is no handler, so a
        ' failed commit propagates to the caller.
        db.Technicien.DeleteAllOnSubmit(From tech In db.Technicien Where tech.Code_technicien = codeTechnicien)
        db.SubmitChanges()
    End Sub

End Class
