' Manages the editing of one Region record: CreateNewRegion or OpenRegion sets up a source object
' and a separate working copy, loads the selectable lists into both, and EnregistrerElement later
' writes the working copy back through AjouterElement or ModifierElement. Each list is built on
' _regionSource and then cloned onto _regionEnCours, so user edits touch only the working copy
' until saving, and ModificationApportee compares the two. Saving copies the working object into
' the source, persists it through RegionRepository, then rewrites each link table keyed by the
' region code. SupprimerElement removes regions with their link rows and translations unless
' RegionTechnicien rows or EleveurViewModel.IsRegionUtilise still reference them. The shared
' functions are lookups that need no open region.
Imports Caltalin.GestionApplicationNamespace
Imports Caltalin.GestionBaseNamespace
Imports Caltalin.ModelBaseNamespace
Imports Caltalin.DataAccess
Imports Caltalin.DataLogger
Imports System.Reflection
Imports System.Reflection.Assembly
Imports System.ComponentModel
Imports Caltalin.TraitementChainesNamespace

Imports System.Windows.Visibility
Imports System.Windows
Imports System.Windows.Controls
Imports Caltalin.ControlInitializer
Imports Caltalin.KeyManagerNamespace
Imports Caltalin.FunctionsApplicationNamespace
Imports System.Linq.Expressions

Imports System.Resources
Imports ICSharpCode.SharpZipLib
Imports System.Data.Linq.SqlClient
Imports System.Windows.Forms
Imports System.Deployment.Application

''' <summary>
''' Concrete model for Region on top of DroitsDAccessModel; it overrides GetElementEnCours,
''' EditionPossible and the two GetListe...Dispo functions for the base class.
''' </summary>
Public Class RegionModel
    Inherits DroitsDAccessModel
    ''' <summary>
    ''' Working copy handed back to the caller and edited by the user; every save and deletion
    ''' helper reads its Code_region and lists.
    ''' </summary>
    Private _regionEnCours As Region
    ''' <summary>
    ''' Reference object for comparison and persistence; after OpenRegion it is the very instance
    ''' the caller passed in, so CopyFrom during a save writes into that caller-owned object.
    ''' </summary>
    Private _regionSource As Region
    ''' <summary>
    ''' Set to True by CreateNewRegion and to False by OpenRegion; EnregistrerElement uses it to
    ''' choose insert or update, and ChargerListeResponsable uses it to choose the technician list.
    ''' </summary>
    Private ajout As Boolean = False

#Region "Methodes héritées"

    ''' <summary>
    ''' Exposes the working copy, not the source, to the base class as a DroitsDAccessTable.
    ''' </summary>
    Public Overrides Function GetElementEnCours() As DroitsDAccessTable
        Return _regionEnCours
    End Function

#End Region

#Region "Armement de proriétés"
    ''' <summary>
    ''' Setting it replaces the working copy without reloading any list or touching _regionSource.
    ''' </summary>
    Public Property RegionEnCours() As Region
        Get
            Return _regionEnCours
        End Get
        Set(ByVal value As Region)
            _regionEnCours = value

        End Set
    End Property
    Public Overrides ReadOnly Property EditionPossible As Boolean
        Get
            ' Editing is allowed only when ADMINISTRATEUR or DEVELOPPEUR is set;
            ' EST_RESPONSABLE_NATION alone does not grant it here.
            If ADMINISTRATEUR Or DEVELOPPEUR Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region

#Region "Fonctions d'acces à la BDD"

    Public Shared Function GetListeElements(Optional afficheObsolete As Boolean = False) As List(Of Region)
        ' Shared methods have no instance, so a temporary RegionModel is created only to read the
        ' type name for the log line.
        EcritLog(New RegionModel().GetType.Name + ":" + System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return RegionRepository.GetListeElements(afficheObsolete)
    End Function
    ''' <summary>
    ''' Pure lookup by country code; nothing on the model is loaded or changed.
    ''' </summary>
    Public Shared Function GetListeElementsByPays(codePays As Integer) As List(Of Region)
        EcritLog(New RegionModel().GetType.Name + ":" + System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return RegionRepository.GetListeElementsByPays(codePays)
    End Function
    Friend Function EnregistrerElement() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Relies on CreateNewRegion or OpenRegion having set ajout and both region objects
        ' beforehand.
        If ajout Then
            Return AjouterElement()
        Else
            Return ModifierElement()
        End If
    End Function
    Public Shared Function GetElementByCode(codeElement As Integer) As Region
        EcritLog(New RegionModel().GetType.Name + ":" + System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            Return RegionRepository.GetElementByCode(codeElement)
        Catch ex As Exception
            ' Errors are reported through ErrorMessage and the caller receives Nothing, so callers
            ' must handle a missing region.
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function
#Region "Listes déroulantes"


    Public Sub ChargerListeResponsable()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' In creation mode the whole list from TechnicienModel.GetListeElements is offered;
            ' when editing, the list comes from GetListeElementsByRegionAdmin for the region's
            ' code.
            If ajout Then
                _regionSource.ListeTechniciens = TechnicienModel.GetListeElements(False, Nothing)
            Else
                _regionSource.ListeTechniciens = TechnicienModel.GetListeElementsByRegionAdmin(False, _regionEnCours.Code_region)
            End If

            'Pour afficher l'organisation obsolète qui ne serait plus dans les actives: 
            If Not IsNothing(RegionEnCours.ResponsableX) Then
                ' The current responsible may be absent from the loaded list, so it is appended
                ' when the list's Contains does not find it, then the list is re-sorted by Nom so
                ' the appended entry takes its alphabetical place.
                If Not _regionSource.ListeTechniciens.Contains(RegionEnCours.ResponsableX) _
                    Then _regionSource.ListeTechniciens.Add(RegionEnCours.ResponsableX)
                _regionSource.ListeTechniciens = _
                    (From region As Technicien In _regionSource.ListeTechniciens Order By region.Nom).ToList()

            End If

            ' The working copy gets a clone of the list, and ResponsableX is then looked up again
            ' by Code_technicien_responsable inside that clone so the selected item belongs to the
            ' working copy's own list; with no matching code FirstOrDefault leaves it Nothing.
            _regionEnCours.ListeTechniciens = CloneListe(_regionSource.ListeTechniciens)
            _regionEnCours.ResponsableX = _
                (From source In _regionEnCours.ListeTechniciens _
                Where source.Code_technicien = _regionEnCours.Code_technicien_responsable).FirstOrDefault

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    ''' <summary>
    ''' Must run after both _regionSource and _regionEnCours exist; each loader catches and reports
    ''' its own exception, so one failing list does not stop the following ones.
    ''' </summary>
    Public Sub ChargerListes()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ChargerListeResponsable()
        ChargerListePays()
        ChargerListeAtelier()
        ChargerListePresentation()
        ChargerListeModules()
        ChargerListeActionsCalcul()
    End Sub
    ''' <summary>
    ''' Builds the full list of used ateliers and marks it from the region's link rows before
    ''' cloning it onto the working copy.
    ''' </summary>
    Public Sub ChargerListeAtelier()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Tous les ateliers
            _regionSource.ListeAteliers = AtelierViewModel.GetListeElementsUtilise()

            'Charge les ateliers indiqués dans la table RegionElevage:
            Dim listeAteliersRegion = RegionRepository.GetListeAteliersByRegion(_regionSource.Code_region)

            ' Only link rows whose Inactif is not True are kept, a null Inactif counting as active
            ' through GetValueOrDefault; the resulting codes are passed to Init on every atelier
            ' of the full list.
            Dim listeAtelierReg = (From source In listeAteliersRegion Where Not source.Inactif.GetValueOrDefault() Select source.Code_atelier).ToList

            For Each item In _regionSource.ListeAteliers
                item.Init(listeAtelierReg)
            Next
            'Clonage pour l'objet en cours (modifiable par l'utilisateur via les listes croisées)
            _regionEnCours.ListeAteliers = CloneListe(_regionSource.ListeAteliers)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as ChargerListeAtelier, applied to presentations and their region links.
    ''' </summary>
    Public Sub ChargerListePresentation()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Tous les presentations
            _regionSource.ListePresentations = PresentationViewModel.GetListeElements
            'Charge les presentations indiquées dans la table RegionPresentation:
            Dim listePresentationsRegion = RegionRepository.GetListePresentationsByRegion(_regionSource.Code_region)
            ' Unlike ateliers and modules, Inactif is tested here without GetValueOrDefault.
            Dim listePresentationReg = (From source In listePresentationsRegion Where Not source.Inactif Select source.Code_presentation).ToList
            For Each item In _regionSource.ListePresentations
                item.Init(listePresentationReg)
            Next
            'Clonage pour l'objet en cours (modifiable par l'utilisateur via les listes croisées)
            _regionEnCours.ListePresentations = CloneListe(_regionSource.ListePresentations)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for countries, read through RegionRepository.GetListeElementsByRegion.
    ''' </summary>
    Public Sub ChargerListePays()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Tous les pays
            _regionSource.ListePays = PaysViewModel.GetListeElements()

            'Charge les pays indiqués pour la région:
            Dim listePaysRegion = RegionRepository.GetListeElementsByRegion(_regionSource.Code_region)

            ' No Inactif filter here: every country row returned for the region contributes its
            ' code.
            Dim listePaysReg = (From source In listePaysRegion Select source.Code_pays).ToList

            For Each item In _regionSource.ListePays
                item.Init(listePaysReg)
            Next
            'Clonage pour l'objet en cours (modifiable par l'utilisateur via les listes croisées)
            _regionEnCours.ListePays = CloneListe(_regionSource.ListePays)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    Friend Sub ValiderAffichageModules()
        'Pour valider chaque catégorie
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Calls UpdateChildren on each module of the working copy that has a Children collection;
        ' modules whose Children is Nothing are skipped.
        For Each [Module] In _regionEnCours.ListeModules
            If Not IsNothing([Module].Children) Then
                [Module].UpdateChildren()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns True when RegionRepository.GetTechniciensActives yields no technician for the region
    ''' and also when that lookup throws, so callers see an error the same way as the empty case;
    ''' False only when at least one is returned.
    ''' </summary>
    Friend Function ObsoleteActive() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Vérification: un responsable est relié à une autre région active:
            Dim listeResp = RegionRepository.GetTechniciensActives(RegionEnCours.Code_region)
            If listeResp.Count = 0 Then
                Return True
            End If

            Return False

        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Loads modules with their children, attaches each module's application date and then enforces
    ''' a single selected child per parent on the working copy.
    ''' </summary>
    Public Sub ChargerListeModules()
        'Charge les modules disponibles et indiqués.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Tous les modules challenges eleveur
            _regionSource.ListeModules = ModuleRegionalViewModel.GetListeElementsToRegion

            'Charge les modules indiqués dans la table RegionChallengeEleveur:
            Dim listeModulesRegion = RegionRepository.GetListeModulesByRegion(_regionSource.Code_region)

            ' Codes of active module links (null Inactif counts as active) are handed to Init on
            ' every module and on each of its children.
            Dim listeModuleReg = _
            (From source In listeModulesRegion Where Not source.Inactif.GetValueOrDefault() Select source.Code_module_regional).ToList

            'Pour chaque module, chaque enfant remontés directement de la BDD
            For Each [module] In _regionSource.ListeModules
                [module].Init(listeModuleReg)
                If Not IsNothing([module].Children) Then
                    For Each child In [module].Children
                        child.Init(listeModuleReg)
                    Next
                End If
            Next

            'Ajouter la date d'application saisie individuellement:
            For Each [module] In _regionSource.ListeModules

                ' Dates come from the unfiltered listeModulesRegion, so an inactive link row still
                ' supplies its Date_application; the first row with the same Code_module_regional
                ' wins.
                Dim trouvé = False
                For Each mod_Reg In listeModulesRegion
                    If [module].Code_module_regional = mod_Reg.Code_module_regional Then
                        [module].Date_application = mod_Reg.Date_application
                        trouvé = True
                        Exit For
                    End If
                Next

                'Pour init à la date du jour:
                If Not trouvé Then
                    ' A module with no link row defaults to today at midnight, e.g. a load at
                    ' 14:35 gives today's date with time 00:00:00.
                    With DateTime.Now
                        [module].Date_application = New Date(.Year, .Month, .Day, 0, 0, 0)
                    End With
                End If
            Next

            ' The cleanup below works on the cloned working list only, so _regionSource keeps the
            ' selections as loaded.
            _regionEnCours.ListeModules = CloneListe(_regionSource.ListeModules)
            'nettoyage des modules parents-enfants non sélectionnés!
            For Each [module] In _regionEnCours.ListeModules
                'Initialisation des modules avec sélection multiple:
                If Not IsNothing([module].Children) Then
                    ' Keeps at most one selected child per parent: the first selected child sets
                    ' parentSelected and every later selected child is cleared. Example: A
                    ' selected, B selected, C unselected ends as A only; if no child was selected,
                    ' Children(0) is selected below.
                    Dim parentSelected = False
                    For Each child In [module].Children
                        If child.Etat.EstSelectionne AndAlso Not parentSelected Then
                            parentSelected = True
                        Else
                            If parentSelected Then
                                child.Etat.EstSelectionne = False
                            End If
                        End If
                    Next

                    'Ajout d'une séelction par défaut
                    If Not parentSelected AndAlso [module].Children.Count > 0 Then _
                        [module].Children(0).Etat.EstSelectionne = True

                End If
            Next
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Sub ChargerListeActionsCalcul()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Each production receives its own clone of the full action list, sorted by
            ' Code_action_calcul, so selection and visibility are held per production.
            _regionSource.ListeProductions = ActionCalculViewModel.GetListeProductionsUtilise

            'Étape 1: recup tous les mesures actions possibles:
            Dim listeMesuresComplete = CType(ActionCalculViewModel.GetListeElements(), List(Of ActionCalcul))

            listeMesuresComplete = listeMesuresComplete.OrderBy(Function(x) x.Code_action_calcul).ToList

            'Étape 2: recup toutes les mesures utilisées par production:
            Dim listeMesuresParProduction = ActionCalculViewModel.GetListeElementsParProduction()

            'Étape 3: recup toutes les mesures utilisées par production actuelles:
            Dim listeActionsUtilise = ActionCalculViewModel.GetListeElementsByRegion(_regionEnCours.Code_region)

            'Étape 4: génération de la liste pour toutes les productions, mais sélectionnés uniquement pour la production utilisée pour vérifier les checkbox:
            For Each production In _regionSource.ListeProductions
                production.ListeActionsCalcul = CloneListe(listeMesuresComplete)

                For Each element In production.ListeActionsCalcul
                    ' Every action starts unchecked and Collapsed; it becomes Visible only when
                    ' listeMesuresParProduction pairs its code with this production.
                    element.Etat.EstSelectionne = False
                    element.Etat.Visible = Visibility.Collapsed
                    For Each mesure In listeMesuresParProduction
                        'Mise à jour visibility
                        If mesure.Code_action_calcul = element.Code_action_calcul _
                            And mesure.Code_production = production.Code_production Then
                            element.Etat.Visible = Visibility.Visible

                            'Mise à jour etat selected
                            '1er cas: la production par défaut: tout checker:
                            Dim found = False
                            ' The checked state comes from the region's own row for the same
                            ' action and production: checked when Inactif is not True, and checked
                            ' by default when no such row exists. Example: action 5 allowed for
                            ' production 2 with a region row Inactif = True shows visible but
                            ' unchecked; with no row it shows checked; if the pair is absent from
                            ' listeMesuresParProduction it stays hidden and unchecked.
                            For Each item In listeActionsUtilise
                                If element.Code_action_calcul = item.Code_action_calcul _
                                    And production.Code_production = item.Code_production Then
                                    element.Etat.EstSelectionne = Not item.Inactif.GetValueOrDefault()
                                    found = True
                                    Exit For
                                End If
                            Next
                            If Not found Then
                                element.Etat.EstSelectionne = True
                                found = True
                            End If
                            ' Only the first matching pair is used, so duplicate pairs in
                            ' listeMesuresParProduction change nothing.
                            Exit For
                        End If
                    Next

                Next
            Next

            _regionEnCours.ListeProductions = CloneListe(_regionSource.ListeProductions)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#End Region
#Region "Méthodes diverses"

    ''' <summary>
    ''' Valider(False) must pass first, otherwise nothing is written and False is returned.
    ''' SetCodeRegion runs on the working copy before CopyFrom, so whatever it sets reaches the
    ''' source object that is inserted and the link tables saved afterwards.
    ''' </summary>
    Public Function AjouterElement() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _regionEnCours.Valider(False) Then
            ' Mise à jour des champs
            _regionEnCours.SetCodeRegion()
            ' Mise a jour du statut pour l'ajout
            _regionEnCours.Statut = 1
            ' Copie de l'objet de travail vers l'objet source
            _regionSource.CopyFrom(_regionEnCours)
            ' Ajout dans la BDD
            If RegionRepository.AjouterElement(_regionSource) Then
                ' Only these roles record the region name in the translation table under "REGION",
                ' the same table name SupprimerTraduction deletes.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    'Pour qu'on puisse le retrouver dans la table de traduction:
                    TraductionRepository.EnregistreDonneeTraduite(_regionEnCours.Code_region, _regionEnCours.Nom, "REGION", "")
                End If
                ' Link tables are written after the region row, from the working copy's lists;
                ' each save helper catches its own errors, so True is returned even if one of them
                ' failed.
                SauvegarderListes()
                Return True
            Else
                ' When the repository reports failure, pending changes are still submitted; an
                ' exception there is reported and pending inserts and deletes are discarded, and
                ' False is returned either way.
                Try
                    db.SubmitChanges()
                Catch ex As Exception
                    ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                    GestionBase.DiscardInsertsAndDeletes()
                End Try

            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Each helper reports its own exception and discards pending inserts and deletes, so the
    ''' remaining lists are still attempted.
    ''' </summary>
    Private Sub SauvegarderListes()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        SauvegarderPays()
        SauvegarderPresentations()
        SauvegarderModules()
        SauvegarderAteliers()
        SauvegarderActionsCalcul()
    End Sub

    ''' <summary>
    ''' Validation uses Valider(True) here, unlike the insert path, and no SetCodeRegion call is
    ''' made because the region already has its code.
    ''' </summary>
    Public Function ModifierElement() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _regionEnCours.Valider(True) Then

            ' Mise a jour du statut pour l'ajout
            _regionEnCours.Statut = 2
            ' Copie de l'objet de travail vers l'objet source
            _regionSource.CopyFrom(_regionEnCours)
            ' Ajout dans la BDD
            Try
                ' An exception discards pending updates and returns False; if the repository
                ' simply returns False, the method falls through to False without discarding
                ' anything.
                If RegionRepository.ModifierElement(_regionSource) Then

                    If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                        'Pour mettre à jour le nom dans la table de traduction:
                        TraductionRepository.EnregistreDonneeTraduite(_regionEnCours.Code_region, _regionEnCours.Nom, "REGION", "")
                    End If
                    SauvegarderListes()
                    Return True
                End If
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())                    'Impossible de mettre à jour !
                GestionBase.DiscardUpdates()
                Return False
            End Try

        End If
        Return False
    End Function
    ''' <summary>
    ''' test only adds an upfront check: if any region in the list has a RegionTechnicien row or is
    ''' reported used by EleveurViewModel.IsRegionUtilise, nothing is deleted and False is returned.
    ''' When every region passes, the deletions still run, only without the message box.
    ''' </summary>
    Public Function SupprimerElement(listeRegions As IList, Optional test As Boolean = False) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim resultat As Boolean

        Dim listeRegionsObsolete = ""
        Dim listTechniciensDansRegion = ""

        Try
            If test Then
                For Each regionTest As Region In listeRegions
                    If (From listeTech As RegionTechnicien In db.RegionTechnicien Where listeTech.Code_region = regionTest.Code_region).Count > 0 _
                        OrElse EleveurViewModel.IsRegionUtilise(regionTest.Code_region) Then
                        Return False
                    End If
                Next
            End If
            ' Vérification pour les régions associées à des techniciens
            For Each regionTest As Region In listeRegions
                ' Each region is copied into a fresh _regionEnCours because SupprimerListes and
                ' its helpers read _regionEnCours.Code_region; after the loop the field holds the
                ' last region of the list.
                _regionEnCours = New Region
                _regionEnCours.CopyFrom(regionTest)
                Dim count = (From listeTech As RegionTechnicien In db.RegionTechnicien Where listeTech.Code_region = _regionEnCours.Code_region).Count
                'Suppression si aucun technicien associé:
                If count = 0 Then
                    'Verification si un eleveur associe
                    If Not EleveurViewModel.IsRegionUtilise(_regionEnCours.Code_region) Then

                        SupprimerListes()
                        SupprimerTraduction(_regionEnCours.Code_region)
                        ' The region row is only queued here and committed by the SubmitChanges
                        ' after the loop, while SupprimerModules and SupprimerTraduction have
                        ' already committed their own deletions.
                        db.Region.DeleteOnSubmit(regionTest)

                    Else
                        ' Blocked regions are collected by name for the final message instead of
                        ' stopping the loop, so the other regions are still deleted.
                        listeRegionsObsolete &= regionTest.Nom & vbCrLf
                        If test Then
                            Return False
                        End If
                    End If

                Else
                    listTechniciensDansRegion &= regionTest.Nom & vbCrLf

                    If test Then
                        Return False
                    End If
                End If
            Next

            db.SubmitChanges()
            If Not test Then

                ' The message groups skipped regions by reason, those used by EleveurViewModel
                ' first, then those with technicians; with no skipped region a success message is
                ' shown.
                If listeRegionsObsolete <> "" Or listTechniciensDansRegion <> "" Then
                    Dim msg = ""
                    If listeRegionsObsolete <> "" Then
                        msg = Traduire("Impossible de supprimer Regions : ", False, False, "") & vbCrLf &
                        listeRegionsObsolete & vbCrLf &
                        Traduire("un éleveur au moins en fait partie !", False, False, "") & vbCrLf
                    End If

                    If listTechniciensDansRegion <> "" Then
                        msg &= Traduire("Impossible de supprimer Regions : ", False, False, "") & vbCrLf &
                        listTechniciensDansRegion & vbCrLf &
                        Traduire("un technicien au moins en fait partie !", False, False, "")
                    End If

                    FunctionsApplication.MsgBox(msg, MsgBoxStyle.OkOnly, Nothing)
                Else
                    FunctionsApplication.MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If

            ' True is returned even when some regions were skipped; the skipped ones only appear
            ' in the message.
            resultat = True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try

        Return resultat

    End Function
    ''' <summary>
    ''' Removes the region's rows for countries, modules, presentations, ateliers, calculation
    ''' actions and RoadBook elements; each step catches its own errors, so later steps still run.
    ''' </summary>
    Private Sub SupprimerListes()
        SupprimerPays()
        SupprimerModules()
        SupprimerPresentations()
        SupprimerAteliers()
        SupprimerActionsCalcul()
        SupprimerITK()
    End Sub

    Private Sub SauvegarderPays()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The whole working list is passed; which entries become rows is decided inside
            ' RegionRepository.SauvegarderListePays.
            RegionRepository.SauvegarderListePays(_regionEnCours.Code_region, _regionEnCours.ListePays)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SupprimerPays()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            RegionRepository.SupprimerPays(_regionEnCours.Code_region)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SauvegarderPresentations()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            RegionRepository.SauvegarderListePresentations(_regionEnCours.Code_region, _regionEnCours.ListePresentations)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SupprimerPresentations()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            RegionRepository.SupprimerPresentations(_regionEnCours.Code_region)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SauvegarderAteliers()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            RegionRepository.SauvegarderListeAteliers(_regionEnCours.Code_region, _regionEnCours.ListeAteliers)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SupprimerAteliers()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            RegionRepository.SupprimerAteliers(_regionEnCours.Code_region)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SauvegarderActionsCalcul()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Action states are saved from ListeProductions, each production carrying its own
            ' cloned action list.
            RegionRepository.SauvegarderListeActionsCalcul(_regionEnCours.Code_region, _regionEnCours.ListeProductions)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SupprimerActionsCalcul()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            RegionRepository.SupprimerActionsCalcul(_regionEnCours.Code_region)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SupprimerITK()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Both RoadBook element sets for the region are removed; if the first call throws, the
            ' second is skipped.
            RoadBookRepository.SupprimerElementsRegion(_regionEnCours.Code_region)
            RoadBookRepository.SupprimerElementsEtapeRegion(_regionEnCours.Code_region)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Public Function ModificationApportee() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' True when EstEgal finds the working copy different from the source, i.e. there is
        ' something to save.
        ModificationApportee = Not _regionEnCours.EstEgal(_regionSource)
    End Function

    ''' <summary>
    ''' Starts a creation: both objects are new, ajout makes EnregistrerElement insert, and the
    ''' lists load for a region that has no link rows yet.
    ''' </summary>
    Public Function CreateNewRegion() As Region
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Creation d'une instance pour l'objet en cours
        _regionEnCours = New Region
        ' Creation d'une instance pour l'objet dans source
        _regionSource = New Region
        ajout = True
        ' Chargement des listes
        ChargerListes()
        Return _regionEnCours

    End Function
    ''' <summary>
    ''' Starts an edit: the caller's object becomes _regionSource itself and the working copy is its
    ''' Clone, so the Region created just before is discarded; ajout False routes EnregistrerElement
    ''' to ModifierElement.
    ''' </summary>
    Public Function OpenRegion(regionChoisi As Region) As Region
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Creation d'une instance pour l'objet en cours
        _regionEnCours = New Region
        ' Creation d'une instance pour l'objet dans source
        _regionSource = regionChoisi
        ajout = False
        ' Copie de l'objet source vers l'objet en cours
        _regionEnCours = _regionSource.Clone

        ' Chargement des listes
        ChargerListes()
        Return _regionEnCours
    End Function
#Region "ModulesSelection"
    ''' <summary>
    ''' Rewrites module links in two commits: every row of the region is deleted and submitted, then
    ''' visible and selected modules and their visible and selected children are inserted with
    ''' Statut 1 and submitted.
    ''' </summary>
    Private Sub SauvegarderModules()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Unless PUBLICATION_CDC_EVREMEX is set, module links are left untouched on
            ' save, but SupprimerModules still removes them when a region is deleted.
            If Not PUBLICATION_CDC_EVREMEX Then
                Exit Sub
            End If

            'Suppression de tous les modules actuels: réinsérés par la suite:
            db.ModuleRegionalRegion.DeleteAllOnSubmit( _
                db.ModuleRegionalRegion.Where(Function(source) source.Code_region = _regionEnCours.Code_region))
            db.SubmitChanges()
            'Réinsertion de tous les modules sélectionnées:
            For Each ModuleCSSelectionne As ModuleRegionalRegion In _regionEnCours.ListeModules
                If ModuleCSSelectionne.Etat.Visible = Visibility.Visible And ModuleCSSelectionne.Etat.EstSelectionne Then

                    db.ModuleRegionalRegion.InsertOnSubmit(New ModuleRegionalRegion() With {.Code_region = _regionEnCours.Code_region,
                                                           .Code_module_regional = ModuleCSSelectionne.Code_module_regional,
                                                           .Date_application = ModuleCSSelectionne.Date_application,
                                                           .Statut = 1})

                End If
                'Ajout de ses enfants, s'il y en a et s'ils sont sélectionnés
                If Not IsNothing(ModuleCSSelectionne.Children) Then
                    For Each EnfantModuleCSSelectionne In ModuleCSSelectionne.Children
                        If EnfantModuleCSSelectionne.Etat.Visible = Visibility.Visible And EnfantModuleCSSelectionne.Etat.EstSelectionne Then
                            ' A child row takes its parent's Date_application, and children are
                            ' checked independently of whether the parent itself is selected.
                            db.ModuleRegionalRegion.InsertOnSubmit(New ModuleRegionalRegion() With {.Code_region = _regionEnCours.Code_region,
                                                           .Code_module_regional = EnfantModuleCSSelectionne.Code_module_regional,
                                                           .Date_application = ModuleCSSelectionne.Date_application,
                                                           .Statut = 1})

                        End If
                    Next
                End If
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    Private Sub SupprimerModules()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Deletes every ModuleRegionalRegion row of the region whatever
            ' PUBLICATION_CDC_EVREMEX holds, and commits at once.
            db.ModuleRegionalRegion.DeleteAllOnSubmit( _
             db.ModuleRegionalRegion.Where(Function(source) source.Code_region = _regionEnCours.Code_region))
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Public Function SupprimerTraduction(codeProduction As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The parameter is compared with Code converted by CDbl, restricted to rows whose
            ' Nom_table is "REGION", as written by AjouterElement and ModifierElement; on error it
            ' reports, discards pending inserts and deletes and returns False.
            db.Traduction.DeleteAllOnSubmit(db.Traduction.Where(Function(ar) CDbl(ar.Code) = codeProduction And ar.Nom_table = "REGION"))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
    Public Shared Function GetListePresentationDispo(codeRegion As Integer) As List(Of Presentation)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim listeDef = RegionRepository.GetListePresentationsByRegion(codeRegion)
            ' Only active presentation links are kept and projected to their PresentationX; an
            ' error yields an empty list rather than Nothing.
            Dim listeSource = (From source In listeDef Where Not source.Inactif Select source.PresentationX).ToList
            Return listeSource
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of Presentation)
        End Try
    End Function
    Friend Overrides Function GetListeModulesDispo(listeSelectedPresentations As List(Of Integer)) As List(Of Integer)
        ' Delegates to ModuleRegionalViewModel with the selected presentation codes.
        Dim result = ModuleRegionalViewModel.GetListeModulesDispoByPresentations(listeSelectedPresentations)
        Return result
    End Function
    Friend Overrides Function GetListeAteliersDispo(listeSelectedPresentations As List(Of Integer)) As List(Of Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Delegates to AtelierViewModel with the selected presentation codes.
        Dim result = AtelierViewModel.GetListeAteliersDispoByPresentations(listeSelectedPresentations)
        Return result
    End Function
#End Region
#End Region
#End Region
End Class
