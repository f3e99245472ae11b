' Edits one farmer (éleveur) and its links to breeding systems, workshops (ateliers), productions
' and races, and loads and saves its workshop parameters and its technical, economic and breeding
' criteria. Each instance keeps two copies of the farmer. _eleveurEnCours receives the edits,
' while _eleveurSource holds the state as loaded or last saved. Change detection compares these
' two copies, along with snapshots taken when each criteria list is loaded. The loaders build on
' one another: the farmer's systems decide which workshops are available, the workshops decide
' which productions are available, and the ModifierListe functions recompute this when the user
' changes a selection. Shared functions wrap repository queries and keep the common farmer
' present, deduplicated and linked to the full lists of systems, productions and races.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows

Public Class EleveurViewModel
#Region "constantes"

    ''' <summary>
    ''' Economic criterion codes. CODE_PRIX_ANIMAL is compared with Code_critere in
    ''' ChargerListeCritereEconomiquesEleveur to decide which economic row is marked active.
    ''' </summary>
    Const CODE_POIDS = 2
    Const CODE_PRIX_KG = 3
    Const CODE_PRIX_ANIMAL = 4

#End Region


#Region "static"

    Public Shared Function GetListeElements(inactif As Boolean) As List(Of Eleveur)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' inactif is passed through unchanged. GetListeElementsSaufCommun and
        ' GetListeElementsEvremex below follow the same pattern: they log, then return the
        ' repository list with no filtering of their own.
        Return BaseRepository.EleveurRepository.GetListeElements(inactif)
    End Function

    ''' <summary>Détecte si la région est utilisée par au moins un éleveur</summary>
    ''' <param name="codeRegion"></param>
    ''' <returns></returns>
    Public Shared Function IsRegionUtilise(ByVal codeRegion As Integer) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return BaseRepository.EleveurRepository.IsRegionUtilise(codeRegion)
    End Function


    Public Shared Function GetListeElementsSaufCommun(inactif As Boolean) As List(Of Eleveur)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return BaseRepository.EleveurRepository.GetListeElementsSaufCommun(inactif)
    End Function

    Public Shared Function GetListeElementsEvremex() As List(Of Eleveur)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return BaseRepository.EleveurRepository.GetListeElementsEvremex
    End Function


    Public Shared Function GetElementByCode(ByVal codeElement As Integer, Optional ByVal codeUser As Integer = -1, Optional ByVal codeRegionUser As Integer = -1) As Eleveur
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Negative codes mean "not supplied", and each one is replaced by the base technician or
        ' the base region before the lookup. For example, GetElementByCode(0), the call
        ' VerifierEleveurCommun makes, looks up farmer 0 under CODE_TECHNICIEN_BASE and
        ' CODE_REGION_BASE.
        If codeUser < 0 Then
            codeUser = CODE_TECHNICIEN_BASE
        End If
        If codeRegionUser < 0 Then
            codeRegionUser = CODE_REGION_BASE
        End If

        Return BaseRepository.EleveurRepository.GetElementByCode(codeElement, codeUser, codeRegionUser)
    End Function

    Public Shared Function GetElementByCodeHeracles(ByVal codeElement As String, Optional ByVal codeUser As Integer = -1, Optional ByVal codeRegionUser As Integer = -1) As Eleveur
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Unlike GetElementByCode, the -1 defaults reach the repository as they are, with no
        ' substitution by the base technician or region.
        Return BaseRepository.EleveurRepository.GetElementByCodeHeracles(codeElement, codeUser, codeRegionUser)
    End Function

    Public Shared Sub VerificationEleveursSansCodeGescom(parentPage As Object)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' A count of one or more shows a translated warning, then opens EleveursGescom inside
            ' a modal WindowVide owned by parentPage. ShowDialog blocks until the user closes it.
            ' Any exception is logged without a user message, and the caller receives no signal of
            ' it.
            Dim nbEleveurSansGescom = BaseRepository.EleveurRepository.GetCountEleveursSansGescom
            If nbEleveurSansGescom > 0 Then
                MsgBox(TraitementChaines.Traduire("Attention, vous avez des éleveurs de " & Eleveur.NomCanope & " sans code GESCOM, SIRET ou EDE !"))
                Dim eleveursGescom As New EleveursGescom
                Dim wind As New WindowVide With {.Owner = parentPage, .Content = eleveursGescom}
                wind.ShowDialog()
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Shared Function GetListeEleveursSansGescom() As List(Of Eleveur)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return BaseRepository.EleveurRepository.GetListeEleveursSansGescom
    End Function

    ''' <summary>Récupère l'éleveur commun et en profite pour corriger les données dans la base</summary>
    ''' <returns></returns>
    Public Shared Function GetEleveurCommun() As Eleveur
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The repository returns every matching record. A count above one triggers the cleanup,
        ' but the value returned is the first element of this earlier fetch, so it reflects the
        ' list as it was before duplicates were deleted or renamed. When there is no common
        ' farmer, FirstOrDefault yields Nothing.
        Dim retour = BaseRepository.EleveurRepository.GetEleveurCommun()
        If retour.Count > 1 Then
            ValiderPlusieursEleveursCommun()
        End If
        Return retour.FirstOrDefault()
    End Function

    ''' <summary>Il est possible qu'il y ait plusieurs fiches eleveurs commun, le cas arrive aparemment et on peut pas les regrouper
    ''' le tri des dates choisi ne permet pas d'obtenir ce que l'on souhaite,</summary>
    Private Shared Sub ValiderPlusieursEleveursCommun()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' The records are fetched again and index 0 is kept as the common farmer. Deletions go
            ' through an instance SupprimerElement with test set to True, which lets a farmer
            ' named "COMMUN" through and suppresses every message box.
            Dim retour = BaseRepository.EleveurRepository.GetEleveurCommun()
            Dim listRetrier = retour.OrderBy(Function(x) x.Code_eleveur).ToList()
            Dim eleveurModel As New EleveurViewModel
            Dim accepteModification As Boolean
            ' The loop starts at 1, so retour(0) is never touched. With three records, only
            ' retour(1) and retour(2) are processed, each one being deleted, emptied of its
            ' products and deleted, or renamed.
            For i = 1 To retour.Count - 1
                accepteModification = False
                If EstEleveurSupprimable(retour(i)) Then
                    eleveurModel.SupprimerElement(New List(Of Eleveur) From {retour(i)}, True)
                Else
                    If EstEleveurDoublonSupprimable(retour(i)) Then
                        ' RecopierProduit repoints the duplicate's products to retour(0) before
                        ' the duplicate is deleted. When the copy reports failure, the duplicate
                        ' is kept and renamed instead.
                        If RecopierProduit(retour(i), retour(0)) Then
                            eleveurModel.SupprimerElement(New List(Of Eleveur) From {retour(i)}, True)
                        Else
                            accepteModification = True
                        End If
                    Else
                        accepteModification = True

                    End If
                End If
                If accepteModification Then
                    ' Renaming is the fallback for any duplicate that stays. A name "COMMUN"
                    ' becomes "COMMUN_1", which the exact comparisons in EstEleveurCommun and
                    ' SupprimerElement no longer match. The parameterless repository
                    ' ModifierElement call is the step that writes the new name.
                    retour(i).Nom_exploitation = retour(i).Nom_exploitation & "_1"
                    BaseRepository.EleveurRepository.ModifierElement()
                End If

            Next
        Catch ex As Exception
            ' An exception stops the loop, so the later entries are not processed. The error is
            ' logged and pending inserts and deletes are discarded.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub


    Public Shared Function GetElementByNom(ByVal nomEleveur As String) As List(Of Integer)
        ' Unlike the other shared wrappers, this one writes no log entry, and its result is a list
        ' of integer codes rather than farmer objects.
        Return BaseRepository.EleveurRepository.GetElementByNom(nomEleveur)
    End Function

#End Region


#Region "variables"

    ''' <summary>
    ''' Working copy bound to the edit screen. The EleveurEnCours setter, the Charger and
    ''' ModifierListe functions and CreateNewEleveur write here, and AjouterElement and
    ''' ModifierElement persist from it.
    ''' </summary>
    Private _eleveurEnCours As New Eleveur
    ''' <summary>
    ''' Reference copy of the farmer as loaded or last saved. ModificationApportee compares the
    ''' working copy against it, and the three SauvegarderCritere subs take Code_eleveur from it
    ''' rather than from the working copy.
    ''' </summary>
    Private _eleveurSource As New Eleveur

#End Region

#Region "propriétés"

    Public Property EleveurEnCours() As Eleveur
        Set(value As Eleveur)
            ' The field is replaced only when IsEquals reports a difference. Assigning an object
            ' that compares equal keeps the instance already held, so later edits to the assigned
            ' object do not reach the view model.
            If Not _eleveurEnCours.IsEquals(value) Then
                _eleveurEnCours = value
            End If
        End Set
        Get
            Return _eleveurEnCours
        End Get
    End Property
    Public Property EleveurSource() As Eleveur
        Set(value As Eleveur)
            ' Same rule as EleveurEnCours: an equal object does not replace the held instance.
            ' OpenEleveur assigns through this setter and then copies from whatever instance the
            ' getter returns.
            If Not _eleveurSource.IsEquals(value) Then
                _eleveurSource = value
            End If
        End Set
        Get
            Return _eleveurSource
        End Get
    End Property

    ''' <summary>
    ''' Live breeding criteria list, set by ChargerListeCritereElevageEleveur. CalculCritereElevage
    ''' reads it, so that loader must run before any direct call to CalculCritereElevage.
    ''' </summary>
    Public listeCriteresElevageEnCours As List(Of TableauCriteresProduction)
    ''' <summary>
    ''' Workshop currently shown, set by the caller. GetListeRacesEleveur, AteliersLiesPresents,
    ''' ChargerListeParametreAtelierElevage, ChargerListeRations, ChargerListeRaceAtelierEleveur,
    ''' ChargerListeEvremex and SauvegarderParametres all read its Code_atelier, so it must be
    ''' assigned before any of them is called.
    ''' </summary>
    Public AtelierEnCours As Atelier
    ''' <summary>
    ''' Written by AteliersLiesPresents whenever the current workshop has exactly one epuisette
    ''' type.
    ''' </summary>
    Public CodeEpuisette As Integer
    Public CodeITK As Integer

    ''' <summary>
    ''' Workshop parameters of the farmer. Both lists are cleared and rebuilt together by
    ''' ChargerListeParametreAtelierElevage, and they stay index-aligned: item i of the current list
    ''' is a copy of item i of the source list, and ModificationApportee compares them position by
    ''' position.
    ''' </summary>
    Private ParametreEnCours As List(Of ParametreAtelierElevage) = New List(Of ParametreAtelierElevage)
    Private ParametreSource As List(Of ParametreAtelierElevage) = New List(Of ParametreAtelierElevage)

    ''' <summary>
    ''' Snapshots cloned when each criteria list is loaded, then compared by
    ''' ModificationCriteresApportee. They start as empty lists rather than Nothing, so a caller
    ''' passing Nothing for one of the lists is told that a change occurred.
    ''' </summary>
    Private ControleCriteresProduction As New List(Of TableauCriteresProduction)
    Private ControleCriteresEconomiques As New List(Of TableauCriteresProduction)
    Private ControleCriteresElevage As New List(Of TableauCriteresProduction)

#End Region

#Region "AjouterElement"

    Public Function AjouterElement() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Valider gates the whole insert. On success, the farmer gets a new code, is owned by the
        ' base technician and region, is stamped with the current time and is marked Ajoute. False
        ' is returned on a validation failure, an insert failure or an association failure.
        If _eleveurEnCours.Valider() Then
            _eleveurEnCours.SetCodeEleveur()
            _eleveurEnCours.Code_user = CODE_TECHNICIEN_BASE
            _eleveurEnCours.Code_region_user = CODE_REGION_BASE
            _eleveurEnCours.Code_technicien = CODE_TECHNICIEN_BASE
            _eleveurEnCours.Date_creation = Date.Now()
            _eleveurEnCours.Statut = StatutEnregistrement.Ajoute

            ' Source is copied before the insert, so it already carries the new code and dates.
            ' After a successful save, ModificationApportee then finds no difference between the
            ' two copies.
            _eleveurSource.CopyFrom(_eleveurEnCours)
            If BaseRepository.EleveurRepository.AjouterElement(_eleveurEnCours) Then
                Try
                    ' Associations are written after the insert because they use the new
                    ' Code_eleveur. A failure in any of them reaches the catch below.
                    SauvegarderSystemesElevage()
                    SauvegarderProductions()
                    SauvegarderRaces()
                    Return True
                Catch ex As Exception
                    Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                    GestionBase.DiscardInsertsAndDeletes()
                End Try

            End If
        End If
        Return False
    End Function
#End Region

#Region "ModifierElement"

    Public Function ModifierElement() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Validation uses Valider(True), unlike the plain Valider() call in AjouterElement. The
        ' status is set to AModifier before the parameterless repository call, and the three
        ' associations are rewritten only when that call returns True.
        If _eleveurEnCours.Valider(True) Then
            _eleveurEnCours.Statut = StatutEnregistrement.AModifier
            _eleveurSource.CopyFrom(_eleveurEnCours)
            Try
                If BaseRepository.EleveurRepository.ModifierElement() Then
                    SauvegarderSystemesElevage()
                    SauvegarderProductions()
                    SauvegarderRaces()
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' Each Sauvegarder association method either rethrows or has no handler, so a
                ' failure in any of them lands here. Pending inserts and deletes are discarded and
                ' the function returns False.
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

#End Region

#Region "SupprimerElement"

    ''' <summary>détermine si l'élément peut être supprimé, c'est à dire qu'il n'est pas utilisé
    ''' On teste si l'éleveur est utilisé dans le calcul. Si c'est le cas, on ne peut pas le supprimer.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Private Shared Function EstEleveurSupprimable(ByVal item As Eleveur) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim codeEleveur = item.Code_eleveur
        ' A farmer counts as deletable when no calculation lists it under its own user and region
        ' codes. With one or more calculations, SupprimerElement inactivates the farmer instead,
        ' and ValiderPlusieursEleveursCommun falls through to its other checks.
        Dim listeCalculs = CalculRepository.GetListeAllCalculsByEleveur(codeEleveur, item.Code_user, item.Code_region_user)
        Dim nbCalculs = listeCalculs.Count
        If nbCalculs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>détermine si l'élément peut être supprimé, c'est à dire qu'il n'est pas utilisé
    ''' On teste si l'éleveur est utilisé dans le calcul. Si c'est le cas, on ne peut pas le supprimer.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Private Shared Function EstEleveurDoublonSupprimable(ByVal item As Eleveur) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim codeEleveur = item.Code_eleveur
        Dim listeCalculs = CalculRepository.GetListeAllCalculsByEleveur(codeEleveur, item.Code_user, item.Code_region_user)
        Dim nbCalculs = listeCalculs.Count
        If nbCalculs = 0 Then
            ' This check is stricter than EstEleveurSupprimable. Besides having no calculations,
            ' the farmer must not be used by any Evremex recipe, and True is returned only when
            ' both conditions hold.
            If BaseRepository.EvremexRecetteRepository.IsEleveurUtilise(codeEleveur, item.Code_user, item.Code_region_user) = False Then
                Return True
            End If
        End If
        Return False
    End Function


    Private Shared Function RecopierProduit(ByVal eleveurSource As Eleveur, eleveurDestination As Eleveur) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Every product of eleveurSource is repointed to eleveurDestination's Code_eleveur.
            ' The parameterless ModifierElement call that follows is the only save step. An
            ' exception anywhere returns False, which makes ValiderPlusieursEleveursCommun keep
            ' and rename the duplicate.
            Dim listeProduit = ProduitRepository.GetListeProduitsByEleveur(eleveurSource.Code_eleveur, eleveurSource.Code_user, eleveurSource.Code_region_user)
            For Each produit In listeProduit
                produit.Code_eleveur = eleveurDestination.Code_eleveur
            Next
            BaseRepository.EleveurRepository.ModifierElement()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try
        Return True
    End Function


    Public Function SupprimerElement(listeEleveurs As System.Collections.IList, Optional test As Boolean = False, Optional worker As BackgroundWorker = Nothing) As Boolean
        ' Farmers are processed in list order. Each one with no calculation is deleted and every
        ' other one is inactivated. When given, worker receives the running count after each item,
        ' including skipped ones: for three selected farmers, it reports 1, 2 and 3.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim inactiver As Boolean = False
        Dim i = 0
        Try
            For Each eleveur As Eleveur In listeEleveurs
                ' VB evaluates the comparison before Not, so this reads as "the name is not
                ' COMMUN, or test is True". With test set, the common farmer is treated like any
                ' other farmer.
                If Not eleveur.Nom_exploitation = "COMMUN" Or test Then
                    If EstEleveurSupprimable(eleveur) Then
                        BaseRepository.EleveurRepository.SupprimerElement(eleveur)
                    Else
                        BaseRepository.EleveurRepository.DesacriverElement(eleveur)
                        inactiver = True
                    End If
                Else
                    ' In a multi-selection, the common farmer is skipped without a message. When
                    ' it is the only item, the function returns True before any progress report,
                    ' showing a warning only when test is False.
                    If listeEleveurs.Count = 1 Then
                        If Not test Then
                            MsgBox(TraitementChaines.Traduire("Impossible de supprimer l'éleveur COMMUN !"))
                        End If
                        Return True
                    End If
                End If
                i += 1
                If Not IsNothing(worker) Then worker.ReportProgress(i)
            Next
            ' Message boxes appear only when test is False. A single farmer gets either the
            ' inactivation message or the success message. Several farmers get one combined
            ' message, with the inactivation sentence appended when at least one of them was
            ' inactivated.
            If Not test Then
                If listeEleveurs.Count = 1 Then
                    If inactiver Then
                        MsgBox(TraitementChaines.Traduire("Cet éléveur a été inactivé car il a des rations ou des produits enregistrés."))
                    Else
                        MsgBox(TraitementChaines.Traduire("Suppression effectuée."))
                    End If
                Else
                    Dim _msg = TraitementChaines.Traduire("Suppressions effectuées. ")
                    If inactiver Then
                        _msg += TraitementChaines.Traduire("Mais au moins un éleveur a été inactivé car il a des rations ou des produits enregistrés.")
                    End If
                    MsgBox(_msg)
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' Any exception, including a repository failure partway through the list, discards
            ' pending inserts and deletes and makes the function return False.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function
#End Region

#Region "charger"

    Public Function ChargerListeSystemeElevage(ByVal transfertBase As Boolean) As List(Of SystemeElevage)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' The common farmer, and any call with transfertBase set to True, gets every item with
            ' EstActive False, which makes the list read-only.
            Dim eleveurCommun = EstEleveurCommun()
            If transfertBase = True Then
                eleveurCommun = True
            End If
            ' Both lists are replaced and then filled with the same instances, so later Etat
            ' changes on an item show up in both. This method must run before ChargerListeAtelier,
            ' which reads _eleveurSource.ListeSystemes. Returns Nothing on error.
            _eleveurSource.ListeSystemes = New List(Of SystemeElevage)
            _eleveurEnCours.ListeSystemes = New List(Of SystemeElevage)
            Dim listeSystemes = SystemeElevageViewModel.GetListeElementsUtilise()

            Dim listeSelect = New List(Of Integer)
            ' The linked codes are read through _eleveurSource, so OpenEleveur or CreateNewEleveur
            ' must have set it first. A farmer with no stored links leaves listeSelect empty, and
            ' no system is selected.
            Dim listeSelectBdd = BaseRepository.SystemeElevageEleveurRepository.GetCodesSEByEleveur(_eleveurSource)
            If listeSelectBdd.Count > 0 Then
                listeSelect = listeSelectBdd
            End If
            For Each unSystemes In listeSystemes
                unSystemes.Etat.EstActive = Not eleveurCommun
                If listeSelect.Contains(unSystemes.Code_systeme_elevage) Then
                    unSystemes.Etat.EstSelectionne = True
                    _eleveurSource.ListeSystemes.Add(unSystemes)
                    _eleveurEnCours.ListeSystemes.Add(unSystemes)
                Else
                    unSystemes.Etat.EstSelectionne = False
                End If
            Next
            Return listeSystemes
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>On récupère tous les ateliers concernés par le nom scientifique sur lequel se base la valeur pour l'éleveur</summary>
    ''' <param name="transfertBase"></param>
    ''' <returns></returns>
    Public Function ChargerListeAtelier(ByVal transfertBase As Boolean) As List(Of Atelier)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            _eleveurSource.ListeAteliers = New List(Of Atelier)
            _eleveurEnCours.ListeAteliers = New List(Of Atelier)

            Dim listeAteliers = AtelierViewModel.GetListeElementsUtiliseByInterface()
            Dim listeSystemesEleveur = New List(Of Integer)
            ' Availability is derived from the systems that ChargerListeSystemeElevage placed in
            ' _eleveurSource. If that list is empty, the lookup has nothing to match, and every
            ' workshop ends up collapsed.
            For Each unSystemeElevage In _eleveurSource.ListeSystemes
                listeSystemesEleveur.Add(unSystemeElevage.Code_systeme_elevage)
            Next

            'récupération de tous les ateliers possibles pour l'éleveur
            Dim listeSelectAtelier = New List(Of Integer)

            Dim listeAtelierEleveur = AtelierEleveurRepository.GetListeElementsByCodeEleveur(_eleveurSource.Code_eleveur, _eleveurSource.Code_user, _eleveurSource.Code_region_user)

            If listeAtelierEleveur.Count > 0 Then
                ' atelier_eleveur holds one row per workshop and race, so Distinct collapses the
                ' rows to workshop codes. For example, rows (atelier 3, race 1) and (atelier 3,
                ' race 2) give the single code 3.
                listeSelectAtelier = listeAtelierEleveur.Select(Function(source) source.Code_atelier).Distinct.ToList
            End If


            Dim listeAteliersDispoBdd = New List(Of Integer)
            Dim listeAteliersDispo = BaseRepository.AtelierSystemeElevageRepository.GetListeAteliersBySE(listeSystemesEleveur)
            If listeAteliersDispo.Count > 0 Then
                listeAteliersDispoBdd = listeAteliersDispo
            End If

            Dim eleveurCommun As Boolean = EstEleveurCommun()
            If transfertBase = True Then
                eleveurCommun = True
            End If

            ' Visibility and selection are set independently. A workshop linked to the farmer but
            ' no longer compatible with its systems is collapsed, yet it is still marked selected
            ' and added to both lists. Both lists share the same instances, as in
            ' ChargerListeSystemeElevage.
            For Each unAtelier In listeAteliers
                If listeAteliersDispoBdd.Contains(unAtelier.Code_atelier) Then
                    unAtelier.Etat.Visible = Visibility.Visible
                Else
                    unAtelier.Etat.Visible = Visibility.Collapsed
                End If
                unAtelier.Etat.EstActive = Not eleveurCommun
                If listeSelectAtelier.Contains(unAtelier.Code_atelier) Then
                    unAtelier.Etat.EstSelectionne = True
                    _eleveurSource.ListeAteliers.Add(unAtelier)
                    _eleveurEnCours.ListeAteliers.Add(unAtelier)
                Else
                    unAtelier.Etat.EstSelectionne = False
                End If
            Next
            Return listeAteliers
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>On récupère les productions qui n'auraient de pas de lien direct à l'éleveur mais au moins aux ateliers
    ''' On charge aussi la table des liens pour les minéraux si par chance ce serait nécessaire</summary>
    ''' <param name="transfertBase"></param>
    ''' <returns></returns>
    Public Function ChargerListeProduction(ByVal transfertBase As Boolean) As List(Of Production)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            _eleveurSource.ListeProductions = New List(Of Production)
            _eleveurEnCours.ListeProductions = New List(Of Production)

            ' The selected codes come from GetListeProductionsEleveur, which reads the working
            ' copy's keys. Availability comes from the workshops in _eleveurSource.ListeAteliers,
            ' so ChargerListeAtelier must run first.
            Dim listeProductions = ProductionViewModel.GetListeElements()


            'récupération de toutes les productions possibles pour l'éleveur
            Dim listeSelect = New List(Of Integer)
            Dim listeSelectBdd = GetListeProductionsEleveur()
            If listeSelectBdd.Count > 0 Then
                listeSelect = listeSelectBdd
            End If

            Dim listeAteliersEleveur = New List(Of Integer)
            For Each unAtelier In _eleveurSource.ListeAteliers
                listeAteliersEleveur.Add(unAtelier.Code_atelier)
            Next


            Dim listeProductionsDispoBdd = New List(Of Integer)
            Dim listeProductionsDispo = ProductionRepository.GetListeProductionsDispoByAtelier(listeAteliersEleveur)
            If listeProductionsDispo.Count > 0 Then
                listeProductionsDispoBdd = listeProductionsDispo.Distinct.ToList
            End If

            Dim eleveurCommun As Boolean = EstEleveurCommun()
            If transfertBase = True Then
                eleveurCommun = True
            End If

            For Each uneProduction In listeProductions
                uneProduction.Etat.EstActive = Not eleveurCommun
                ' A production is visible when at least one of the farmer's workshops offers it.
                ' Whether it is selected depends only on the stored links, so a linked production
                ' can be selected while collapsed.
                If listeProductionsDispoBdd.Contains(uneProduction.Code_production) Then
                    uneProduction.Etat.Visible = Visibility.Visible
                Else
                    uneProduction.Etat.Visible = Visibility.Collapsed
                End If
                If listeSelect.Contains(uneProduction.Code_production) Then
                    uneProduction.Etat.EstSelectionne = True
                    _eleveurSource.ListeProductions.Add(uneProduction)
                    _eleveurEnCours.ListeProductions.Add(uneProduction)
                Else
                    uneProduction.Etat.EstSelectionne = False
                End If
            Next
            Return listeProductions
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Function ChargerListeRaces(ByVal listeRacesListView As List(Of RaceAtelier), ByVal transfertBase As Boolean) As List(Of RaceAtelier)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            _eleveurSource.ListeRaces = New List(Of RaceAtelier)
            _eleveurEnCours.ListeRaces = New List(Of RaceAtelier)

            Dim listeRaces = RaceAtelierRepository.GetListeRacesUtilises

            'récupération de toutes les races possibles pour l'éleveur
            Dim listeSelect = Nothing
            ' Selection comes from the stored atelier_eleveur rows when the view passes no list.
            ' Otherwise it comes from the view's items that are both selected and visible. An
            ' empty result leaves listeSelect as Nothing, and no race is selected.
            If IsNothing(listeRacesListView) = True Then
                Dim listeSelectBdd = AtelierEleveurRepository.GetListeElementsByCodeEleveur(_eleveurSource.Code_eleveur, _eleveurSource.Code_user, _eleveurSource.Code_region_user)
                If listeSelectBdd.Count > 0 Then
                    listeSelect = listeSelectBdd
                End If
            Else
                Dim listeTest = listeRacesListView.ToList

                Dim selection = listeTest.Where(Function(ae) ae.Etat.EstSelectionne = True And ae.Etat.Visible = Visibility.Visible).Select(Function(ae) ae).ToList
                If selection.Count > 0 Then
                    listeSelect = selection
                End If
            End If

            ' listeSelect is declared without a type, so the inner loop reads Code_atelier and
            ' Code_race by late binding. This works on either list it may hold: AtelierEleveur
            ' rows or RaceAtelier items.
            Dim eleveurCommun = EstEleveurCommun()
            If transfertBase = True Then
                eleveurCommun = True
            End If
            For Each uneRace In listeRaces
                uneRace.Etat.EstActive = Not eleveurCommun
                uneRace.Etat.Visible = Visibility.Visible
                ' Race code 0 is always inactive and collapsed, but it can still be matched below
                ' and stored in both lists.
                If uneRace.Code_race = 0 Then
                    uneRace.Etat.EstActive = False
                    uneRace.Etat.Visible = Visibility.Collapsed
                End If
                uneRace.Etat.EstSelectionne = False
                If Not IsNothing(listeSelect) Then
                    For Each selection In listeSelect
                        ' A race matches only when both its workshop and race codes match. For
                        ' example, a selection of (3, 2) marks only the item for atelier 3 and
                        ' race 2. The source list receives a clone, while the working list
                        ' receives the displayed instance itself, so later Etat changes in the
                        ' view reach only _eleveurEnCours.
                        If selection.Code_atelier = uneRace.Code_atelier And selection.Code_race = uneRace.Code_race Then
                            uneRace.Etat.EstSelectionne = True
                            _eleveurSource.ListeRaces.Add(uneRace.Clone())
                            _eleveurEnCours.ListeRaces.Add(uneRace)
                        End If
                    Next
                End If
            Next
            Return listeRaces
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function
#End Region

#Region "modifier"

    Public Function ModifierListeAtelier(ByVal listeAteliers As List(Of Atelier), ByVal listeSystemes As List(Of SystemeElevage)) As List(Of Atelier)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            'On contrôle que les ateliers proposés soient bien encore compatibles avec les types de systèmes en cours
            Dim listeTypesSeTest As New List(Of Integer)
            ' Only systems marked selected count as the farmer's current systems. A Nothing list
            ' gives an empty code list.
            If Not IsNothing(listeSystemes) Then
                For Each unSystemeElevage In listeSystemes
                    If unSystemeElevage.Etat.EstSelectionne = True Then
                        listeTypesSeTest.Add(unSystemeElevage.Code_systeme_elevage)
                    End If
                Next
            End If

            'on cherche les ateliers qui sont compatibles avec des systèmes d'éleveur
            Dim listeAteliersBddTransfertAtelier = BaseRepository.AtelierSystemeElevageRepository.GetListeAteliersBySE(listeTypesSeTest)

            Dim atelierSelected As Atelier = Nothing
            If Not IsNothing(listeAteliers) Then
                For Each unAtelier As Atelier In listeAteliers
                    If listeAteliersBddTransfertAtelier.Contains(unAtelier.Code_atelier) Then
                        ' Visibility.Visible is 0, so this test is true for a workshop that was
                        ' hidden or collapsed. A workshop that has just become compatible is
                        ' auto-selected, while one that was already visible keeps the user's
                        ' choice.
                        If unAtelier.Etat.Visible <> 0 Then
                            unAtelier.Etat.EstSelectionne = True
                        End If
                        unAtelier.Etat.Visible = Visibility.Visible
                        atelierSelected = unAtelier
                    Else
                        unAtelier.Etat.Visible = Visibility.Collapsed
                    End If
                Next
            End If
            ' For the common farmer, ListeAteliers is left untouched. Otherwise it is rebuilt from
            ' the visible, selected items, so workshops that are no longer compatible drop out of
            ' what SauvegarderRaces and ValiderRaces see.
            If EstEleveurCommun() = False Then
                _eleveurEnCours.ListeAteliers = New List(Of Atelier)
                If Not IsNothing(listeAteliers) Then
                    For Each unAtelier As Atelier In listeAteliers
                        If unAtelier.Etat.Visible = Visibility.Visible And unAtelier.Etat.EstSelectionne = True Then
                            _eleveurEnCours.ListeAteliers.Add(unAtelier)
                        End If
                    Next
                End If
            End If
            Return listeAteliers

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Function ModifierListeProduction(ByVal listeProductions As List(Of Production), ByVal listeAteliers As List(Of Atelier)) As List(Of Production)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            'on contrôle que les ateliers proposés soient bien encore compatibles avec les types de systèmes en cours
            Dim listeAteliersTest As New List(Of Integer)
            If Not IsNothing(listeAteliers) Then
                For Each unAtelier In listeAteliers
                    ' Same two-step pattern as ModifierListeAtelier, one level down. Only
                    ' workshops that are selected and visible determine which productions are
                    ' compatible.
                    If unAtelier.Etat.EstSelectionne = True And unAtelier.Etat.Visible = Visibility.Visible Then
                        listeAteliersTest.Add(unAtelier.Code_atelier)
                    End If
                Next
            End If

            'on cherche les productions qui sont compatibles avec des ateliers
            Dim listeProductionsBddTransfertProduction = ProductionRepository.GetListeProductionsDispoByAtelier(listeAteliersTest)

            Dim productionSelected As Production = Nothing
            If Not IsNothing(listeProductions) Then
                For Each uneProduction As Production In listeProductions
                    If listeProductionsBddTransfertProduction.Contains(uneProduction.Code_production) Then
                        ' Same auto-select rule as for workshops: a production revealed by this
                        ' pass becomes selected, while one already visible keeps its current
                        ' selection.
                        If uneProduction.Etat.Visible <> 0 Then
                            uneProduction.Etat.EstSelectionne = True
                        End If
                        uneProduction.Etat.Visible = Visibility.Visible
                        productionSelected = uneProduction
                    Else
                        uneProduction.Etat.Visible = Visibility.Collapsed
                    End If
                Next
            End If
            ' Only visible, selected productions are written back to the working copy, and only
            ' when the farmer is not the common one.
            If EstEleveurCommun() = False Then
                _eleveurEnCours.ListeProductions = New List(Of Production)
                If Not IsNothing(listeProductions) Then
                    For Each uneProduction As Production In listeProductions
                        If uneProduction.Etat.Visible = Visibility.Visible And uneProduction.Etat.EstSelectionne = True Then
                            _eleveurEnCours.ListeProductions.Add(uneProduction)
                        End If
                    Next
                End If
            End If
            Return listeProductions

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Function ModifierListeRaces(ByVal listeRaces As List(Of RaceAtelier), ByVal listeAteliers As List(Of Atelier)) As List(Of RaceAtelier)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            'On contrôle que les ateliers proposés soient bien encore compatibles avec les types de systèmes en cours
            Dim listeAteliersTest As New List(Of Integer)
            If Not IsNothing(listeAteliers) Then
                For Each unAtelier In listeAteliers
                    If unAtelier.Etat.EstSelectionne = True And unAtelier.Etat.Visible = Visibility.Visible Then
                        listeAteliersTest.Add(unAtelier.Code_atelier)
                    End If
                Next
            End If

            'on cherche les races qui sont compatibles avec des ateliers
            Dim listeRacesTest = RaceAtelierRepository.GetListeRacesByAteliers(listeAteliersTest)

            Dim raceSelected As RaceAtelier = Nothing
            If Not IsNothing(listeRaces) Then
                For Each uneRace As RaceAtelier In listeRaces
                    ' There is no auto-selection here, since only visibility changes. Contains
                    ' relies on the RaceAtelier type's own equality to match items against the
                    ' races allowed for the selected workshops.
                    If listeRacesTest.Contains(uneRace) Then
                        uneRace.Etat.Visible = Visibility.Visible
                        raceSelected = uneRace
                    Else
                        uneRace.Etat.Visible = Visibility.Collapsed
                    End If
                    If uneRace.Code_race = 0 Then uneRace.Etat.Visible = Visibility.Collapsed
                Next
            End If
            If EstEleveurCommun() = False Then
                _eleveurEnCours.ListeRaces = New List(Of RaceAtelier)
                If Not IsNothing(listeRaces) Then
                    For Each uneRace As RaceAtelier In listeRaces
                        ' Race code 0 is kept in the working list whatever its visibility or
                        ' selection. SauvegarderRaces later keeps it only when its workshop is
                        ' selected and visible.
                        If (uneRace.Etat.Visible = Visibility.Visible And uneRace.Etat.EstSelectionne = True) Or uneRace.Code_race = 0 Then
                            _eleveurEnCours.ListeRaces.Add(uneRace)
                        End If
                    Next
                End If
            End If
            Return listeRaces

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


#End Region

#Region "new / open"
    Public Function CreateNewEleveur() As Eleveur
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Code_eleveur is set to -1 on both copies until AjouterElement calls SetCodeEleveur. Both
        ' copies share the same PaysX and RegionX objects. Because of the setter rule, if the held
        ' farmer already equals a fresh Eleveur, that old instance is the one that receives these
        ' values.
        EleveurEnCours = New Eleveur
        EleveurSource = New Eleveur
        EleveurEnCours.Code_eleveur = -1
        EleveurSource.Code_eleveur = -1
        EleveurEnCours.PaysX = PaysViewModel.GetElementByCode(1)
        EleveurSource.PaysX = EleveurEnCours.PaysX
        EleveurEnCours.RegionX = RegionRepository.GetElementByCode(CODE_REGION_BASE)
        EleveurSource.RegionX = EleveurEnCours.RegionX
        Return EleveurEnCours
    End Function


    Public Function OpenEleveur(eleveurChoisi As Eleveur) As Eleveur
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' EleveurSource is given the caller's object itself, and the working copy is filled from
        ' it through CopyFrom. Edits made on EleveurEnCours are therefore compared against the
        ' object the caller chose.
        EleveurEnCours = New Eleveur
        EleveurSource = eleveurChoisi
        EleveurEnCours.CopyFrom(EleveurSource)
        Return EleveurEnCours
    End Function

    Public Function GetNomExploitation() As String
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return EleveurEnCours.Nom_exploitation
    End Function


    Public Function EstEleveurCommun() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' This is an exact comparison on the working copy's name. Renamed duplicates such as
        ' "COMMUN_1" do not match.
        If EleveurEnCours.Nom_exploitation = "COMMUN" Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region


#Region "Assiciations"

    Private Sub SauvegarderSystemesElevage()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            ' Nothing is written when the working copy has no system list. On failure, pending
            ' changes are discarded and the exception is rethrown, so AjouterElement and
            ' ModifierElement return False.
            If IsNothing(_eleveurEnCours.ListeSystemes) Then Exit Sub
            BaseRepository.SystemeElevageEleveurRepository.SauvegarderListeSE(_eleveurEnCours.Code_eleveur, _eleveurEnCours.Code_user, _eleveurEnCours.Code_region_user, _eleveurEnCours.ListeSystemes)

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try
    End Sub

    Private Sub SauvegarderProductions()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' This sub has no handler, so an exception goes straight to the catch in AjouterElement or
        ' ModifierElement.
        ProductionEleveurRepository.SauvegarderListeProductionEleveur(_eleveurEnCours.ListeProductions, _eleveurEnCours.Code_eleveur, _eleveurEnCours.Code_user, _eleveurEnCours.Code_region_user)
    End Sub

    ''' <summary>Dans certains cas, on passe le code race = 0 dans la table atelier_eleveur et il ne faut pas l'insérer</summary>
    Private Sub SauvegarderRaces()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim listeAtelierEleveur As New List(Of AtelierEleveur)
            If IsNothing(_eleveurEnCours.ListeRaces) Then Exit Sub
            For Each uneRace As RaceAtelier In _eleveurEnCours.ListeRaces
                ' VB binds And tighter than Or, so this reads as "(selected and visible) or race
                ' 0". A race-0 entry passes whatever its Etat.
                If uneRace.Etat.EstSelectionne And uneRace.Etat.Visible = Visibility.Visible Or uneRace.Code_race = 0 Then
                    'We try to find atelier in eleveur mais il y en a plusieur avec le meme code_atelier et impossible d'utiliser le code race pour choisir car on sauvegarde aussi code_race=0
                    'Donc on doit trouver l'atelier ici sans utiliser _eleveurEnCours.ListeAteliers.Where(Function(at) at.Code_atelier = uneRace.Code_atelier).SingleOrDefault()
                    Dim codeAtelier = uneRace.Code_atelier
                    ' If two workshops in ListeAteliers share this code, SingleOrDefault throws,
                    ' and the exception reaches the catch below. A race whose workshop is missing
                    ' from the list yields Nothing and is skipped.
                    Dim atelier As Atelier = _eleveurEnCours.ListeAteliers.Where(Function(at) at.Code_atelier = codeAtelier).Select(Function(at) at).SingleOrDefault()

                    If Not IsNothing(atelier) Then
                        ' The workshop must also be selected and visible. For example, a race
                        ' entry (atelier 3, race 0) becomes a row only when atelier 3 is ticked
                        ' and shown.
                        If atelier.Etat.EstSelectionne And atelier.Etat.Visible = Visibility.Visible Then
                            Dim atelierEleveur = New AtelierEleveur With {.Code_eleveur = _eleveurEnCours.Code_eleveur, .Code_user = _eleveurEnCours.Code_user, .Code_region_user = _eleveurEnCours.Code_region_user,
                                                                          .Code_atelier = uneRace.Code_atelier, .Code_race = uneRace.Code_race}
                            listeAtelierEleveur.Add(atelierEleveur)
                        End If
                    End If
                End If

            Next
            ' The complete list is handed over together with the farmer keys, even when it is
            ' empty.
            AtelierEleveurRepository.SauvegarderAtelierEleveur(listeAtelierEleveur, _eleveurEnCours.Code_eleveur, _eleveurEnCours.Code_user, _eleveurEnCours.Code_region_user)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try
    End Sub


    Public Function GetListeAteliers() As List(Of Atelier)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Returns the source list filled by ChargerListeAtelier, not the working list that
        ' ModifierListeAtelier rebuilds.
        Return _eleveurSource.ListeAteliers
    End Function

#End Region


    Public Function EstEleveurHeracles() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A code of "0" counts as no link. VB string equality also treats Nothing as equal to an
        ' empty string, so a missing code returns False too.
        If Not _eleveurEnCours.Code_client_heracles = "" And Not _eleveurEnCours.Code_client_heracles = "0" Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>Retourne la liste des productions associées à l'éleveur</summary>
    ''' <returns></returns>
    Public Function GetListeProductionsEleveur() As List(Of Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The lookup uses the working copy's keys. The result holds one code per returned row and
        ' is not deduplicated.
        Dim listeProductions = ProductionEleveurRepository.GetListeProductionEleveur(_eleveurEnCours.Code_eleveur, _eleveurEnCours.Code_user, _eleveurEnCours.Code_region_user)
        Return listeProductions.Select(Function(source) source.Code_production).ToList
    End Function


    Public Function GetListeRacesEleveur() As List(Of Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Only the farmer code and AtelierEnCours are passed; no user or region codes are
        ' involved.
        Dim listeRaces = AtelierEleveurRepository.GetListeRacesEleveur(_eleveurEnCours.Code_eleveur, AtelierEnCours.Code_atelier)
        Return listeRaces.Select(Function(source) source.Code_race).ToList
    End Function

    ''' <summary>renvoie l'information de savoir si les ateliers liés et les autres critères sont présents pour l'atelier et production donné (donc si il y a un éleveur associé ) et que donc on peut faire un calcul depuis les critères techniques</summary>
    ''' <returns></returns>
    Public Function AteliersLiesPresents() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        'le 27/04/2018 : code bien repérer quand l'utilisateur change d'atelier pour qu'il n'y ait pas 2 ateliers associés
        Dim typesEpuisette = BaseRepository.TypeEpuisetteRepository.GetElementByAtelier(AtelierEnCours.Code_atelier)
        ' Only exactly one epuisette type counts. With none or several, the method returns False
        ' and CodeEpuisette is left unchanged. With one, CodeEpuisette is updated before the
        ' linked flags are checked, so it changes even when False is returned.
        If typesEpuisette.Count = 1 Then
            Dim typeEpuisette = typesEpuisette.FirstOrDefault

            CodeEpuisette = typeEpuisette.Code_type_epuisette

            Dim codeAtelierLie1 As Boolean? = typeEpuisette.Code_atelier_lie_1
            Dim codeAtelierLie2 As Boolean? = typeEpuisette.Code_atelier_lie_2

            'si on a un atelier lié de saisie, on sait qu'il sera utilisé pour le calcul et donc il faudra qu'il soit associé à l'éleveur
            If codeAtelierLie1 OrElse codeAtelierLie2 Then
                Return True
            End If

        End If
        Return False
    End Function

    Public Function ChargerListeParametreAtelierElevage() As List(Of ParametreAtelierElevage)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Both lists are cleared in place rather than replaced, so any reference already
            ' handed out sees the new content.
            ParametreEnCours.Clear()
            ParametreSource.Clear()

            Dim listeParametre = BaseRepository.ParametreAtelierRepository.GetListeElementsByCodeAtelier(AtelierEnCours.Code_atelier)
            For Each parametre In listeParametre
                Dim codeParametre = parametre.Code_parametre
                ' A parameter with no stored value for this farmer gets a fresh default owned by
                ' the base technician and region, with its ParametreX loaded.
                Dim parametreEleveur = BaseRepository.ParametreAtelierElevageRepository.GetElement(AtelierEnCours.Code_atelier, codeParametre, _eleveurEnCours.Code_eleveur)
                If IsNothing(parametreEleveur) Then
                    parametreEleveur = New ParametreAtelierElevage With {.Code_parametre = codeParametre, .Code_eleveur = _eleveurEnCours.Code_eleveur,
                              .Code_atelier = AtelierEnCours.Code_atelier, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .ParametreX = ParametreViewModel.GetElementByCode(codeParametre)}
                End If
                ParametreSource.Add(parametreEleveur)
            Next

            ' The working list receives new objects filled through CopyFrom, while the source list
            ' keeps the loaded ones. The working list itself is returned, so the screen edits the
            ' same list that SauvegarderParametres writes.
            For i = 0 To ParametreSource.Count - 1
                Dim ele = New ParametreAtelierElevage()
                ele.CopyFrom(ParametreSource(i))
                ParametreEnCours.Add(ele)
            Next
            Return ParametreEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

#Region "critères"

    Public Function GetValeurEleveur(ByVal codeRace As Integer, ByVal codeProduction As Integer, ByVal codeNiveau As Integer, codeCritere As Integer, ByVal codeTypeRation As Integer?, ByVal codePhase As Integer?) As Nullable(Of Single)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A missing phase becomes 0. The ration type is passed through CInt(Val(...)) before
        ' reaching the repository.
        If IsNothing(codePhase) Then codePhase = 0
        Dim valeurCritere = CritereProductionEleveurRepository.ChargerValeurCritereEleveur(codeProduction, CInt(Val(codeTypeRation)), codeNiveau, codeRace, _eleveurEnCours.Code_eleveur, codeCritere, codePhase)
        Return valeurCritere
    End Function

    Public Function GetValeurEconomiqueEleveur(ByVal codeRace As Integer, ByVal codeProduction As Integer, ByVal codeNiveau As Integer, codeCritere As Integer) As Nullable(Of Single)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim valeurCritere = CritereEconomiqueProductionEleveurRepository.ChargerValeurCritereEleveur(codeProduction, codeNiveau, codeRace, _eleveurEnCours.Code_eleveur, codeCritere)
        Return valeurCritere
    End Function


    Public Function GetValeurElevageEleveur(ByVal codeRace As Integer, ByVal codeProduction As Integer, ByVal codeNiveau As Integer, codeCritere As Integer) As Nullable(Of Single)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim valeurCritere = CritereElevageProductionEleveurRepository.ChargerValeurCritereEleveur(codeProduction, codeNiveau, codeRace, _eleveurEnCours.Code_eleveur, codeCritere)
        Return valeurCritere
    End Function

    Public Function ChargerListeCritereElevageEleveur(ByVal codeProduction As Integer, codeRace As Integer, ByVal codeNiveau As Integer) As List(Of TableauCriteresProduction)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Three sources feed each row: the criteria defined for the production, reference
            ' values specific to niveau and race, and generic reference values used as a fallback.
            Dim listeCriteresReference = CritereElevageProductionReferenceRepository.ChargerListeCriteresReferenceByProduction(codeProduction, codeNiveau, codeRace)
            Dim listeCriteresProduction = CritereElevageProductionRepository.ChargerListeCriteresElevageByProduction(codeProduction, False)
            Dim listeCriteresReferenceGeneriques = CritereElevageProductionReferenceRepository.ChargerListeCriteresReference(codeProduction)

            Dim listeTableauCriteresProduction = New List(Of TableauCriteresProduction)

            For Each unCritereProduction In listeCriteresProduction
                Dim codeCritere = unCritereProduction.Code_critere_elevage
                Dim critereRef = listeCriteresReference.Where(Function(pr) pr.Code_critere_elevage = codeCritere).SingleOrDefault()
                unCritereProduction.CodeProduction = codeProduction

                Dim unTableauCriteresProduction = New TableauCriteresProduction With {.Code_critere = unCritereProduction.Code_critere_elevage,
                                                                                      .NomTraduction = unCritereProduction.NomTraduction, .Unite = unCritereProduction.UniteX.Nom}

                ' The specific reference value wins. Only when it is missing does
                ' RenvoieCritereElevageReference search the generic list for this criterion,
                ' production, niveau and race.
                If Not IsNothing(critereRef) Then
                    unTableauCriteresProduction.Valeur_ref = critereRef.Valeur_ref
                Else
                    Dim critereReferenceGeneriques = RenvoieCritereElevageReference(listeCriteresReferenceGeneriques, unCritereProduction.Code_critere_elevage, codeProduction, CInt(Val(codeNiveau)), CInt(Val(codeRace)))
                    If Not IsNothing(critereReferenceGeneriques) Then
                        unTableauCriteresProduction.Valeur_ref = critereReferenceGeneriques.Valeur_ref
                    End If
                End If

                unTableauCriteresProduction.Code_niveau = codeNiveau
                unTableauCriteresProduction.Code_production = codeProduction
                unTableauCriteresProduction.Code_race = codeRace
                unTableauCriteresProduction.Valeur = GetValeurElevageEleveur(codeRace, codeProduction, codeNiveau, codeCritere)

                unTableauCriteresProduction.EstComboBox = False
                unTableauCriteresProduction.EstTextBox = False
                unTableauCriteresProduction.EstCheckBox = False
                unTableauCriteresProduction.Etat.EstActive = True
                unTableauCriteresProduction.IsEnabled = True

                ' The criterion code decides the editor shown for the row: a combo box, a checkbox
                ' or a text box.
                Select Case unTableauCriteresProduction.Code_critere
                    Case 3, 7, 8, 12
                        unTableauCriteresProduction.EstComboBox = True
                        If IsNothing(unTableauCriteresProduction.Valeur) Then
                            unTableauCriteresProduction.IndexComboBox = 0
                        Else
                            ' Stored values start at 1, while combo indexes start at 0. A Valeur
                            ' of 2 gives index 1, and a missing value selects index 0.
                            unTableauCriteresProduction.IndexComboBox = unTableauCriteresProduction.Valeur - 1
                        End If
                        If Not IsNothing(unTableauCriteresProduction.Valeur_ref) Then
                            unTableauCriteresProduction.IndexComboBoxReference = unTableauCriteresProduction.Valeur_ref - 1
                        End If
                    Case 6
                        If Declarations.PUBLICATION_CDC_NOV_2018 Then
                            unTableauCriteresProduction.EstComboBox = True
                            If IsNothing(unTableauCriteresProduction.Valeur) Then
                                unTableauCriteresProduction.IndexComboBox = 0
                            Else
                                ' With the publication flag set, the stored value is used directly
                                ' as the index. Without it, the criterion is a checkbox whose
                                ' missing value becomes 0.
                                unTableauCriteresProduction.IndexComboBox = unTableauCriteresProduction.Valeur
                            End If
                            If Not IsNothing(unTableauCriteresProduction.Valeur_ref) Then
                                unTableauCriteresProduction.IndexComboBoxReference = unTableauCriteresProduction.Valeur_ref
                            End If
                        Else
                            unTableauCriteresProduction.EstCheckBox = True
                            If IsNothing(unTableauCriteresProduction.Valeur) Then
                                unTableauCriteresProduction.Valeur = 0
                            End If
                        End If
                    Case 4, 5
                        unTableauCriteresProduction.EstTextBox = True
                    Case 10 'Synchro chair lyso == Thi * Hygro
                        unTableauCriteresProduction.EstTextBox = True
                        unTableauCriteresProduction.Etat.EstActive = False
                        unTableauCriteresProduction.IsEnabled = False
                    Case Else
                        unTableauCriteresProduction.EstTextBox = True
                End Select

                ' ValeurPrecedent keeps the value as loaded for this row.
                unTableauCriteresProduction.ValeurPrecedent = unTableauCriteresProduction.Valeur

                listeTableauCriteresProduction.Add(unTableauCriteresProduction)
            Next
            ' The snapshot is cloned before CalculCritereElevage runs. Criterion 10 therefore
            ' holds its stored value in the snapshot, while the live list receives the computed
            ' THI.
            ControleCriteresElevage = FunctionsApplication.CloneListe(Of TableauCriteresProduction)(listeTableauCriteresProduction)
            listeCriteresElevageEnCours = listeTableauCriteresProduction

            CalculCritereElevage()


            Return listeTableauCriteresProduction
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Function ChargerListeCritereEconomiquesEleveur(ByVal codeProduction As Integer, codeRace As Integer, ByVal codeNiveau As Integer) As List(Of TableauCriteresProduction)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim listeCriteres = CritereEconomiqueProductionRepository.ChargerListeCriteresEconomiquesByProduction(codeProduction, False)
            Dim listeCriteresReference = CritereEconomiqueProductionReferenceRepository.ChargerListeCriteresReferenceByProduction(codeProduction, codeNiveau, codeRace)
            Dim listeCriteresNationaux = CritereEconomiqueProductionNationalRepository.GetListeCriteresNationaux(codeProduction)

            Dim listeTableauCriteresProduction = New List(Of TableauCriteresProduction)

            For Each unCritereProduction In listeCriteres
                Dim codeCritere = unCritereProduction.Code_critere_economique
                ' The niveau- and race-specific reference value is applied first.
                Dim critereRef = listeCriteresReference.Where(Function(pr) pr.Code_critere_economique = codeCritere).SingleOrDefault()
                Dim critereNational As CritereEconomiqueProductionNational = Nothing
                ' When CODE_PAYS_BASE is not 1, a national row matching niveau, race, country and
                ' criterion overrides that reference value.
                If CODE_PAYS_BASE <> 1 Then
                    critereNational = listeCriteresNationaux.Where(Function(source) source.Code_niveau = codeNiveau And source.Code_race = codeRace _
                                                                       And source.Code_pays = CODE_PAYS_BASE And source.Code_critere_economique = codeCritere).SingleOrDefault()
                End If


                Dim unTableauCriteresProduction = New TableauCriteresProduction With {.Code_critere = unCritereProduction.Code_critere_economique,
                                                                                      .NomTraduction = unCritereProduction.NomTraduction, .Unite = unCritereProduction.UniteX.Nom}
                If Not IsNothing(critereRef) Then
                    unTableauCriteresProduction.Valeur_ref = critereRef.Valeur_ref
                End If
                If Not IsNothing(critereNational) Then
                    unTableauCriteresProduction.Valeur_ref = critereNational.Valeur_ref
                End If


                unTableauCriteresProduction.Code_niveau = codeNiveau
                unTableauCriteresProduction.Code_production = codeProduction
                unTableauCriteresProduction.Code_race = codeRace
                unTableauCriteresProduction.Valeur = GetValeurEconomiqueEleveur(codeRace, codeProduction, codeNiveau, unCritereProduction.Code_critere_economique)


                ' Only the CODE_PRIX_ANIMAL row is active. Code 4 is also the only row given
                ' IsEnabled False at the next step.
                If unTableauCriteresProduction.Code_critere = CODE_PRIX_ANIMAL Then
                    unTableauCriteresProduction.Etat.EstActive = True
                Else
                    unTableauCriteresProduction.Etat.EstActive = False
                End If
                unTableauCriteresProduction.IsEnabled = True
                If unCritereProduction.Code_critere_economique = 4 Then unTableauCriteresProduction.IsEnabled = False


                unTableauCriteresProduction.ValeurPrecedent = unTableauCriteresProduction.Valeur

                listeTableauCriteresProduction.Add(unTableauCriteresProduction)
            Next
            ' Snapshot for ModificationCriteresApportee, cloned before the list is handed to the
            ' screen.
            ControleCriteresEconomiques = FunctionsApplication.CloneListe(Of TableauCriteresProduction)(listeTableauCriteresProduction)


            Return listeTableauCriteresProduction
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    Public Function ChargerListeCritereProductionEleveur(ByVal codeProduction As Integer, ByVal codeRace As Integer, ByVal codeNiveau As Integer, ByVal codeTypeRation As Integer, ByVal codePhase As Integer?) As List(Of TableauCriteresProduction)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Defaulting the phase to 0 ensures codePhase.Value below always has a value.
            If IsNothing(codePhase) Then codePhase = 0
            Dim listeCriteres = CritereProductionRepository.ChargerListeCriteresByProductionTypeRation(codeProduction, codeTypeRation, False)
            Dim listeCriteresReference = CritereProductionReferenceRepository.ChargerListeCriteresReferenceByProduction(codeProduction, codeTypeRation, codeNiveau,
                                                                                                                        codeRace, codePhase.Value)
            Dim listeTableauCriteresProduction = New List(Of TableauCriteresProduction)
            For Each unCritereProduction In listeCriteres
                Dim codeCritere = unCritereProduction.Code_critere
                Dim critereRef = listeCriteresReference.Where(Function(pr) pr.Code_critere = codeCritere).SingleOrDefault()

                Dim unTableauCriteresProduction = New TableauCriteresProduction
                ' A reference row supplies the name, unit, reference value and min/max bounds.
                ' Without one, the name and unit come from the criterion itself, and the three
                ' values stay Nothing.
                If Not IsNothing(critereRef) Then
                    unTableauCriteresProduction.Code_critere = critereRef.Code_critere
                    unTableauCriteresProduction.NomTraduction = critereRef.CritereX.Nom
                    unTableauCriteresProduction.Unite = critereRef.CritereX.UniteX.Nom
                    unTableauCriteresProduction.Valeur_ref = critereRef.Valeur_ref
                    unTableauCriteresProduction.Valeur_min = critereRef.Valeur_min
                    unTableauCriteresProduction.Valeur_max = critereRef.Valeur_max
                    unTableauCriteresProduction.IsEnabled = True
                Else
                    unTableauCriteresProduction.Code_critere = unCritereProduction.Code_critere
                    unTableauCriteresProduction.NomTraduction = unCritereProduction.Nom
                    unTableauCriteresProduction.Unite = unCritereProduction.UniteX.Nom

                    unTableauCriteresProduction.Valeur_ref = Nothing
                    unTableauCriteresProduction.Valeur_min = Nothing
                    unTableauCriteresProduction.Valeur_max = Nothing
                    unTableauCriteresProduction.IsEnabled = True
                End If
                ' The name is overwritten with the criterion's translated name in both branches.
                unTableauCriteresProduction.NomTraduction = unCritereProduction.NomTraduction
                unTableauCriteresProduction.Code_niveau = codeNiveau
                unTableauCriteresProduction.Code_production = codeProduction
                unTableauCriteresProduction.Code_race = codeRace
                unTableauCriteresProduction.Code_type_ration = codeTypeRation
                unTableauCriteresProduction.Code_phase = codePhase.Value
                unTableauCriteresProduction.Valeur = GetValeurEleveur(codeRace, codeProduction, codeNiveau, codeCritere, codeTypeRation, codePhase)

                unTableauCriteresProduction.EstComboBox = False
                unTableauCriteresProduction.EstTextBox = True
                Select Case unTableauCriteresProduction.Code_critere
                    ' Criterion 19 is a combo box with 1-based stored values. A Valeur of 3 gives
                    ' index 2, and a missing value gives index 0.
                    Case 19
                        unTableauCriteresProduction.EstComboBox = True
                        unTableauCriteresProduction.EstTextBox = False
                        If IsNothing(unTableauCriteresProduction.Valeur) Then
                            unTableauCriteresProduction.IndexComboBox = 0
                        Else
                            unTableauCriteresProduction.IndexComboBox = unTableauCriteresProduction.Valeur - 1
                        End If
                        If Not IsNothing(unTableauCriteresProduction.Valeur_ref) Then
                            unTableauCriteresProduction.IndexComboBoxReference = unTableauCriteresProduction.Valeur_ref - 1
                        End If
                End Select

                unTableauCriteresProduction.ValeurPrecedent = unTableauCriteresProduction.Valeur


                listeTableauCriteresProduction.Add(unTableauCriteresProduction)
            Next
            ' Snapshot of the technical criteria for ModificationCriteresApportee.
            ControleCriteresProduction = FunctionsApplication.CloneListe(Of TableauCriteresProduction)(listeTableauCriteresProduction)

            Return listeTableauCriteresProduction
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function
#End Region

    Public Sub CalculCritereElevage()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        'Récupération des valeurs de Tm
        Dim elementTm = listeCriteresElevageEnCours.Where(Function(element1) element1.Code_critere = 2).Select(Function(element1) element1).SingleOrDefault
        'Récupération des valeurs de Hum
        Dim element2 = listeCriteresElevageEnCours.Where(Function(element1) element1.Code_critere = 9).Select(Function(element1) element1).SingleOrDefault
        'Récupération des item pour champ synchro
        Dim critereQui_Doit_Disparaitre = listeCriteresElevageEnCours.Where(Function(element1) element1.Code_critere = 10).Select(Function(element1) element1).SingleOrDefault
        'Calcul du Thi
        If Not IsNothing(critereQui_Doit_Disparaitre) Then
            ' Criterion 10 is computed from criterion 2 (temperature) and criterion 9 (humidity),
            ' once for the farmer's values and once for the reference values. When criterion 10 is
            ' not in the list, nothing changes.
            critereQui_Doit_Disparaitre.Valeur = Arrondi(RenvoieValeurTHI(elementTm.Valeur, element2.Valeur))
            critereQui_Doit_Disparaitre.Valeur_ref = Arrondi(RenvoieValeurTHI(elementTm.Valeur_ref, element2.Valeur_ref))
        End If
    End Sub


    Public Shared Function RenvoieValeurTHI(valTemperature As Single?, valHumidite As Single?) As Single
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Val turns the nullable inputs into plain numbers before the comparison.
            valTemperature = Val(valTemperature)
            valHumidite = Val(valHumidite)
            ' Below 22 the result is the fixed value 64. For example, T = 30 and H = 50 give tF =
            ' 86, temp = 0.55 - 0.275 = 0.275 and temp2 = 54 - 26 = 28, so the result is 86 - 7.7
            ' = 78.3.
            If valTemperature < 22 Then
                Return 64
            Else
                Dim tF = 1.8 * valTemperature + 32
                Dim temp = 0.55 - 0.0055 * valHumidite
                Dim temp2 = 1.8 * valTemperature - 26
                Dim valTotal = tF - (temp * temp2)
                Return valTotal
            End If
        Catch ex As Exception
            ' On error the exception message is logged and sent, and the function returns the same
            ' 64 used for low temperatures.
            EcritLog(ex.Message)
            EnvoieLog()
        End Try
        Return 64
    End Function


    Public Function ChargerListeRaceAtelierEleveur() As List(Of Race)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim listeAteliersRaces = AtelierEleveurRepository.GetListeRacesEleveur(_eleveurEnCours.Code_eleveur, AtelierEnCours.Code_atelier)

            ' The races come from the farmer's atelier_eleveur rows for the current workshop. They
            ' are ordered by RaceGenerique, then by translated name. Returns Nothing on error.
            Dim listeRaces As List(Of Race) = listeAteliersRaces.Select(Function(source) source.RaceX).ToList

            Dim listeRetour = listeRaces.OrderBy(Function(x) x.RaceGenerique).ThenBy(Function(x) x.NomTraduction).ToList()
            Return listeRetour

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    Public Sub SauvegarderCritereTechniques(ByVal listeCriteresTechniques As List(Of TableauCriteresProduction))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The three savers key on the source copy's Code_eleveur, so the farmer must have been
        ' opened or saved first.
        CritereProductionEleveurRepository.SauvegarderCritereTechniques(listeCriteresTechniques, _eleveurSource.Code_eleveur)
    End Sub

    Public Sub SauvegarderCritereEconomiques(ByVal listeCriteresEconomiques As List(Of TableauCriteresProduction))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        CritereEconomiqueProductionEleveurRepository.SauvegarderCritereEconomiques(listeCriteresEconomiques, _eleveurSource.Code_eleveur)
    End Sub

    Public Sub SauvegarderCritereElevage(ByVal listeCriteresElevage As List(Of TableauCriteresProduction), ucSaisieEnvironnement As SaisieEnvironnement)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        CritereElevageProductionEleveurRepository.SauvegarderCritereElevage(listeCriteresElevage, _eleveurSource.Code_eleveur, ucSaisieEnvironnement)
    End Sub

    Public Function ChargerListeRations(ByVal archive As Boolean) As List(Of Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim listeCodesCalculsEnfants = CalculRepository.RenvoieListeCalculsEnfant()
            Dim listeProductionsByAtelier = ProductionViewModel.GetListeElementsByAtelier(AtelierEnCours.Code_atelier)
            Dim listeIdProductionsByAtelier As List(Of Integer) = listeProductionsByAtelier.Select(Function(source) source.Code_production).ToList

            ' Only the farmer's calculations for productions of the current workshop are listed.
            ' Nothing is returned both when there are none and when an error occurs, so callers
            ' receive Nothing rather than an empty list.
            Dim listeCalculs = CalculRepository.GetListeCalculsEleveurProduction(EleveurEnCours.Code_eleveur, listeIdProductionsByAtelier, False, archive)
            If listeCalculs.Count > 0 Then
                Return listeCalculs
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

        Return Nothing
    End Function


    Public Sub SauvegarderParametres()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Saves the working parameter list under the current workshop and the farmer's keys.
            ' Errors are logged but not rethrown, and the caller gets no result to check.
            BaseRepository.ParametreAtelierElevageRepository.SauvegarderParametres(ParametreEnCours, AtelierEnCours.Code_atelier, EleveurEnCours.Code_eleveur, EleveurEnCours.Code_user, EleveurEnCours.Code_region_user)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub


    Public Function ChargerListeEpuisette(ByVal codeEpuisetteChoisi As Integer) As List(Of Epuisette)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return BaseRepository.EpuisetteRepository.ChargerListeEpuisetteEleveur(EleveurEnCours.Code_eleveur, codeEpuisetteChoisi)
    End Function

    Public Function ChargerListeITK(ByVal codeTypeITK As Integer, codeRace As Integer) As List(Of ITK)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return BaseRepository.ITKRepository.GetListeITKEleveur(EleveurEnCours.Code_eleveur, codeTypeITK, codeRace)
    End Function

    Public Function ChargerListeCalculs(ByVal archive As Boolean) As List(Of Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Unlike ChargerListeRations, this returns the repository's list even when it is
            ' empty. Nothing is returned only on error.
            Dim listeCalcul = CalculRepository.GetListeCalculByEleveur(EleveurEnCours.Code_eleveur, EleveurEnCours.Code_user, EleveurEnCours.Code_region_user, archive)

            Return listeCalcul
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
        Return Nothing
    End Function


    Public Function ChargerListeEvremex() As List(Of EvremexRecette)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Needs AtelierEnCours. On error the exception is logged and Nothing is returned.
            Return EvremexRecetteViewModel.GetListeElements(EleveurEnCours.Code_eleveur, AtelierEnCours.Code_atelier)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
        Return Nothing
    End Function


    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' The farmer is compared first. When the two copies are equal, each working parameter is
        ' compared with the source parameter at the same index, relying on the alignment that
        ' ChargerListeParametreAtelierElevage builds.
        If Not EleveurEnCours.EstEgal(EleveurSource) Then
            Return True
        Else
            For i = 0 To ParametreEnCours.Count - 1
                Dim ele = ParametreEnCours(i)
                If Not ele.EstEgal(ParametreSource(i)) Then
                    Return True
                End If
            Next
            Return False
        End If

    End Function

    Public Function ValiderSystemes() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' True when at least one system is in the working copy. ValiderAteliers applies the same
        ' rule to workshops.
        If EleveurEnCours.ListeSystemes.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Function ValiderAteliers() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If EleveurEnCours.ListeAteliers.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>Le fait de vérifier que tous les ateliers ont une race ajoutée est inutile
    ''' Et en plus problématique car dès que l'on modifie la ration et qu'un nouvel atelier est ajouté, la sauvegarde est conditionnée par l'ajout...  Et donc un jour où un utilisateur change une ration, il est embetté...
    ''' donc il faut revoir le process
    ''' </summary>
    ''' <returns></returns>
    Public Function ValiderRaces() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        'J'ai retiré le contrôle de présence d'une race pour l'atelier Co-produits car cela ne veut rien dire car on a un code CO-PRODUIT_CULTURES
        'Mais idéalement, il faudrait avoir un rationneur par co-produits neutre 

        For Each unAtelier In EleveurEnCours.ListeAteliers
            ' Workshop 7 is exempt. Every other workshop needs at least one race other than 0. For
            ' example, workshop 3 linked only to race 0 makes the result False. An empty workshop
            ' list gives True.
            If Not unAtelier.Code_atelier = 7 Then
                Dim raceOk As Boolean = False
                For Each uneRace In EleveurEnCours.ListeRaces
                    If uneRace.Code_atelier = unAtelier.Code_atelier And uneRace.Code_race <> 0 Then
                        raceOk = True
                        Exit For
                    End If
                Next
                If raceOk = False Then
                    Return False
                End If
            End If

        Next
        Return True
    End Function

    Public Function ModificationCriteresApportee(ByVal listeCriteresTechniques As List(Of TableauCriteresProduction), ByVal listeCriteresEconomiques As List(Of TableauCriteresProduction), listeCriteresElevage As List(Of TableauCriteresProduction)) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Each of the three lists follows the same rules. A list with no snapshot counts as
        ' changed. A count mismatch, or a snapshot criterion missing from the list, returns False.
        ' Otherwise the first criterion that differs from its snapshot returns True, with entries
        ' matched by Code_critere.
        If Not IsNothing(listeCriteresTechniques) Then
            If IsNothing(ControleCriteresProduction) Then Return True

            If Not ControleCriteresProduction.Count = listeCriteresTechniques.Count Then
                Return False
            End If
            For i = 0 To ControleCriteresProduction.Count - 1
                Dim codeCritere = ControleCriteresProduction(i).Code_critere
                Dim critereSource = listeCriteresTechniques.Where(Function(cr) cr.Code_critere = codeCritere).Select(Function(cr) cr).SingleOrDefault()
                If Not IsNothing(critereSource) Then

                    If Not critereSource.EstEgal(ControleCriteresProduction(i)) Then
                        Return True
                    End If
                Else
                    Return False
                End If
            Next

        Else
            ' When the caller passes Nothing but a snapshot exists, a change is reported. Because
            ' the snapshot fields start as empty lists, this happens before any loader has run.
            If Not IsNothing(ControleCriteresProduction) Then Return True
        End If

        If Not IsNothing(listeCriteresEconomiques) Then
            If IsNothing(ControleCriteresEconomiques) Then Return True

            If Not ControleCriteresEconomiques.Count = listeCriteresEconomiques.Count Then
                Return False
            End If
            For i = 0 To ControleCriteresEconomiques.Count - 1
                Dim codeCritere = ControleCriteresEconomiques(i).Code_critere
                Dim critereSource = listeCriteresEconomiques.Where(Function(cr) cr.Code_critere = codeCritere).Select(Function(cr) cr).SingleOrDefault()
                If Not IsNothing(critereSource) Then

                    If Not critereSource.EstEgal(ControleCriteresEconomiques(i)) Then
                        Return True
                    End If
                Else
                    Return False
                End If
            Next
        Else
            If Not IsNothing(ControleCriteresEconomiques) Then Return True
        End If

        If Not IsNothing(listeCriteresElevage) Then
            If IsNothing(ControleCriteresElevage) Then Return True

            If Not ControleCriteresElevage.Count = listeCriteresElevage.Count Then
                Return False
            End If
            For i = 0 To ControleCriteresElevage.Count - 1
                Dim codeCritere = ControleCriteresElevage(i).Code_critere
                Dim critereSource = listeCriteresElevage.Where(Function(cr) cr.Code_critere = codeCritere).Select(Function(cr) cr).SingleOrDefault()
                If Not IsNothing(critereSource) Then

                    If Not critereSource.EstEgal(ControleCriteresElevage(i)) Then
                        Return True
                    End If
                Else
                    Return False
                End If
            Next
        Else
            If Not IsNothing(ControleCriteresElevage) Then Return True
        End If

        Return False
    End Function

    Public Shared Sub VerifierEleveurCommun()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' This call runs before the country check, so duplicate common farmers are cleaned up even
        ' when CODE_PAYS_BASE is 0.
        Dim existeEleveur = GetEleveurCommun()

        If CODE_PAYS_BASE = 0 Then Exit Sub
        'On met à jour ou on ajoute l'éleveur commun sauf pour la France à cause d'Heracles
        If IsNothing(existeEleveur) Then
            Try
                ' Ajout
                Dim eleveur = GetElementByCode(0)
                BaseRepository.EleveurRepository.AjouterEleveurCommun(eleveur)
                Dim existeEleveurAjoute = GetEleveurCommun()
                If Not IsNothing(existeEleveurAjoute) Then
                    'ajout automatique des ateliers pour cet éleveur car tous les produits et les ateliers sont disponibles
                    Try
                        'Atelier
                        Dim listeRaces = RaceAtelierRepository.GetListeRacesUtilises()
                        ' Every race in use is linked, which also links the workshops those races
                        ' belong to.
                        AtelierEleveurRepository.SauvegarderAtelierEleveur(listeRaces, existeEleveurAjoute.Code_eleveur)
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                        GestionBase.DiscardInsertsAndDeletes()
                    End Try

                    ' Système d'élevage
                    Try
                        Dim listeSystemes = SystemeElevageViewModel.GetListeElements()
                        For Each unSystemes In listeSystemes
                            unSystemes.Etat.EstSelectionne = True
                        Next
                        BaseRepository.SystemeElevageEleveurRepository.SauvegarderListeSE(existeEleveurAjoute.Code_eleveur, existeEleveurAjoute.Code_user, existeEleveurAjoute.Code_region_user, listeSystemes)
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                        GestionBase.DiscardInsertsAndDeletes()
                    End Try

                    ' Produit
                    Try
                        Dim listeProductions = ProductionViewModel.GetListeElements()
                        For Each uneProduction In listeProductions
                            uneProduction.Etat.EstSelectionne = True
                            uneProduction.Etat.Visible = Visibility.Visible
                        Next
                        ProductionEleveurRepository.SauvegarderListeProductionEleveur(listeProductions, existeEleveurAjoute.Code_eleveur, existeEleveurAjoute.Code_user, existeEleveurAjoute.Code_region_user)
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                        GestionBase.DiscardInsertsAndDeletes()
                    End Try
                End If

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            End Try
        End If
        Dim eleveurCommun As Eleveur
        eleveurCommun = GetEleveurCommun()

        If Not IsNothing(eleveurCommun) Then
            Try
                ' An inactive common farmer is reactivated through the AModifier status and the
                ' parameterless repository save.
                Dim inactif = eleveurCommun.Inactif
                If inactif Then
                    eleveurCommun.Inactif = False
                    eleveurCommun.Statut = StatutEnregistrement.AModifier
                    BaseRepository.EleveurRepository.ModifierElement()
                End If

                ' Système d'élevage
                Dim listSE = SystemeElevageViewModel.GetListeElements()
                Dim listeSE = BaseRepository.SystemeElevageEleveurRepository.GetCodesSEByEleveur(eleveurCommun)
                ' Links are resynchronised only when counts differ. If the farmer has as many
                ' linked systems as exist in total, nothing is rewritten, whichever codes they
                ' are.
                If listSE.Count <> listeSE.Count Then
                    For Each unSystemes In listSE
                        unSystemes.Etat.EstSelectionne = True
                    Next
                    BaseRepository.SystemeElevageEleveurRepository.SauvegarderListeSE(eleveurCommun.Code_eleveur, eleveurCommun.Code_user, eleveurCommun.Code_region_user, listSE)
                End If

                ' Production
                Dim listePr = ProductionViewModel.GetListeElements()
                Dim listeProductions = ProductionEleveurRepository.GetListeProductionEleveur(eleveurCommun.Code_eleveur, eleveurCommun.Code_user, eleveurCommun.Code_region_user)
                ' The same count rule applies to productions. When the counts differ, every
                ' production is selected, made visible and saved.
                If listePr.Count <> listeProductions.Count Then
                    'test sur la production : on les rajoute toutes
                    Try
                        Dim listeProductionsAjout = ProductionViewModel.GetListeElements()
                        For Each uneProduction In listeProductionsAjout
                            uneProduction.Etat.EstSelectionne = True
                            uneProduction.Etat.Visible = Visibility.Visible
                        Next
                        ProductionEleveurRepository.SauvegarderListeProductionEleveur(listeProductionsAjout, eleveurCommun.Code_eleveur, eleveurCommun.Code_user, eleveurCommun.Code_region_user)
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                        GestionBase.DiscardInsertsAndDeletes()
                    End Try

                End If

                ' Atelier
                Dim listeRaceS = RaceAtelierRepository.GetListeRacesUtilises()
                Dim listeAtelier = AtelierEleveurRepository.GetListeElementsByCodeEleveur(eleveurCommun.Code_eleveur)
                ' On a count mismatch, the common farmer's atelier_eleveur rows are deleted and
                ' then rebuilt directly in the database from the race_atelier pairs of the
                ' application's workshops.
                If listeRaceS.Count <> listeAtelier.Count Then
                    Declarations.myBaseConnector.LanceRequete("DELETE from atelier_eleveur where code_eleveur = " & eleveurCommun.Code_eleveur & " and code_user = " & eleveurCommun.Code_user & " and code_region_user = " & eleveurCommun.Code_region_user)
                    Dim listeAteliersIdDispo = AtelierRepository.RenvoieListeAteliersDispo()
                    ' An empty list of available workshops inserts every workshop of the
                    ' application. Otherwise the insert is limited to the listed codes.
                    If listeAteliersIdDispo.Count = 0 Then
                        Declarations.myBaseConnector.LanceRequete("insert into atelier_eleveur (code_atelier, code_eleveur, code_race, code_user, code_region_user, statut) 
                                            select race_atelier.code_atelier," & eleveurCommun.Code_eleveur & ",race_atelier.code_race," & eleveurCommun.Code_user & "," & eleveurCommun.Code_region_user & ",1 from race_atelier, atelier_application_jalvelio where (code_application_jalvelio = " & GestionInterfaces.ApplicationJalveLio.Code_application & " and race_atelier.code_atelier = atelier_application_jalvelio.code_atelier)")
                    Else
                        Dim ids As String = ""
                        For Each nouvelId In listeAteliersIdDispo
                            ids += nouvelId & ","
                        Next
                        ' The trailing comma is removed, so "3,5," becomes "3,5". This branch is
                        ' reached only when the list has at least one entry.
                        ids = Left(ids, ids.Count - 1)
                        Declarations.myBaseConnector.LanceRequete("insert into atelier_eleveur (code_atelier, code_eleveur, code_race, code_user, code_region_user, statut) 
                                            select race_atelier.code_atelier," & eleveurCommun.Code_eleveur & ",race_atelier.code_race," & eleveurCommun.Code_user & "," & eleveurCommun.Code_region_user & ",1 from race_atelier, atelier_application_jalvelio where (code_application_jalvelio = " & GestionInterfaces.ApplicationJalveLio.Code_application & " and race_atelier.code_atelier = atelier_application_jalvelio.code_atelier and atelier_application_jalvelio.code_atelier in (" & ids & "))")
                    End If

                End If

            Catch ex As Exception
                ' A failure anywhere in this resynchronisation discards pending inserts and
                ' deletes before logging.
                GestionBase.DiscardInsertsAndDeletes()
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            End Try

        End If
    End Sub


    ''' <summary>
    ''' The farmers of the technician and region of paramDB, by name, as ElementUser; inactive ones
    ''' only when inactif is True, as GetListeElements does for the base.
    ''' </summary>
    Public Shared Function GetListeElementsEntite(inactif As Boolean, paramDB As ParametresApplication.Base.ParamDB) As List(Of ElementUser)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The filter and sort run in the query. ElementUser objects are built afterwards, from the
        ' list already materialised by the first ToList.
        Return (From elv In Db.Eleveur
                Where elv.Code_user = paramDB.CodeUser AndAlso elv.Code_region_user = paramDB.CodeRegion AndAlso (inactif OrElse elv.Inactif = False)
                Order By elv.Nom_exploitation
                Select elv).ToList().Select(Function(elv) New ElementUser(elv.Code_eleveur, elv.Code_user, elv.Code_region_user, elv.Nom_exploitation)).ToList()
    End Function

End Class
