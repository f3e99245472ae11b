Imports System.Windows

''' <summary>
''' Edits one technician at a time, as RegionModel does for regions: _technicienSource holds the
''' values as loaded and _technicienEnCours the copy the user edits. The shared lookups hand on to
''' TechnicienRepository. Every right below is read from the stored technician rows or from the
''' rights flags already set; nothing is granted when the row is missing.
''' </summary>
Public Class TechnicienModel
    Inherits DroitsDAccessModel
    Private _technicienEnCours As Technicien
    Private _technicienSource As Technicien
    Private ajout As Boolean = False

    ''' <summary>
    ''' Raised when a technician is saved without any client, so the screen shows the page where
    ''' clients are chosen.
    ''' </summary>
    Public Event OpenPageRegions()

    Public Overrides Function GetElementEnCours() As DroitsDAccessTable
        Return _technicienEnCours
    End Function

    Public ReadOnly Property TechnicienEnCours() As Technicien
        Get
            Return _technicienEnCours
        End Get
    End Property

#Region "Droits"
    Public Overrides ReadOnly Property EditionPossible As Boolean
        Get
            Return ADMINISTRATEUR Or DEVELOPPEUR
        End Get
    End Property
    Public ReadOnly Property EditionMondialPossible As Boolean
        Get
            Return ADMINISTRATEUR Or DEVELOPPEUR
        End Get
    End Property
    Public ReadOnly Property EditionRegionalPossible As Boolean
        Get
            Return ADMINISTRATEUR Or DEVELOPPEUR Or EST_RESPONSABLE_REGION
        End Get
    End Property

    ''' <summary>
    ''' True only when the technician's stored row says the test version is allowed for him.
    ''' </summary>
    Public Shared Function EstVersionTestAutorisee(codeTechnicien As Integer) As Boolean
        Dim technicien As Technicien = GetElementByCode(codeTechnicien)
        Return Not IsNothing(technicien) AndAlso technicien.Version_test
    End Function

    ''' <summary>
    ''' The code of the first active technician (by code) whose stored Administrateur flag is set;
    ''' -1, which matches no technician, when there is none or the read fails.
    ''' </summary>
    Public Shared Function RenvoieCodeTechnicienAdministrateur() As Integer
        Try
            Dim codes = (From tech In db.Technicien Where tech.Administrateur = True And Not tech.Inactif Order By tech.Code_technicien Select tech.Code_technicien).ToList
            If codes.Count > 0 Then Return codes(0)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return -1
    End Function

    Public Shared Function RenvoieEmailTechnicienAdministrateur() As String
        Dim technicien As Technicien = GetElementByCode(RenvoieCodeTechnicienAdministrateur())
        If IsNothing(technicien) Then Return ""
        Return technicien.Email
    End Function

    ''' <summary>
    ''' The code names no stored flag or setting that marks the help-desk technician, so this
    ''' answers -1, which matches no technician.
    ''' </summary>
    Public Shared Function RenvoieCodeTechnicienHelpDesk() As Integer
        Return -1
    End Function

    ''' <summary>
    ''' The code names no stored right or setting for this option, so it is never offered.
    ''' </summary>
    Public Shared Function CanopeDisponible() As Boolean
        Return False
    End Function
#End Region

#Region "Fonctions d'acces à la BDD"
    Public Shared Function GetElementByCode(codeElement As Integer) As Technicien
        Return TechnicienRepository.GetElementByCode(codeElement)
    End Function
    Public Shared Function GetListeElements(anciens As Boolean, afficheSolutions As Boolean) As List(Of Technicien)
        Return TechnicienRepository.GetListeElements(anciens, afficheSolutions)
    End Function
    Public Shared Function GetListeElementsByRegion(anciens As Boolean, codeRegion As Integer) As List(Of Technicien)
        Return TechnicienRepository.GetListeElementsByRegion(anciens, codeRegion)
    End Function
    Public Shared Function GetListeElementsByRegionAdmin(anciens As Boolean, codeRegion As Integer) As List(Of Technicien)
        Return TechnicienRepository.GetListeElementsByRegionAdmin(anciens, codeRegion)
    End Function
    Public Shared Function GetListeElementsByPays(anciens As Boolean, codePays As Integer) As List(Of Technicien)
        Return TechnicienRepository.GetListeElementsByPays(anciens, codePays)
    End Function

    ''' <summary>
    ''' 0 when no technician has this name and first name.
    ''' </summary>
    Public Shared Function GetCodeByNomPrenom(nom As String, prenom As String) As Integer
        Return (From tech In db.Technicien Where tech.Nom = nom And tech.Prenom = prenom Select tech.Code_technicien).FirstOrDefault
    End Function

    ''' <summary>
    ''' The presentations of the technician's active links for the region; Nothing when the read fails.
    ''' </summary>
    Public Shared Function GetListePresentationDispo(codeTechnicien As Integer, Optional codeRegion As Integer? = Nothing) As List(Of Presentation)
        Try
            Dim region As Integer = If(codeRegion, CODE_REGION_BASE)
            Dim codes = (From source In db.PresentationTechnicien Where source.Code_technicien = codeTechnicien And source.Code_region = region And Not source.Inactif Select source.Code_presentation).ToList
            Return (From p As Presentation In PresentationViewModel.GetListeElements Where codes.Contains(p.Code_presentation)).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Drops "~" and spaces, as for the technician's sub-folder name.
    ''' </summary>
    Public Shared Function NettoyerTexte(texte As String) As String
        Return Replace(Replace(texte, "~", ""), " ", "")
    End Function
    Public Shared Function RenvoieLogin(nomPrenom As String) As String
        Return LCase(NettoyerTexte(nomPrenom))
    End Function
#End Region

#Region "Edition"
    Public Function ChargerListeElements(Optional anciens As Boolean = False, Optional afficheSolutions As Boolean = False, Optional codeRegion As Integer? = Nothing) As List(Of Technicien)
        If codeRegion.HasValue Then Return GetListeElementsByRegion(anciens, codeRegion.Value)
        Return GetListeElements(anciens, afficheSolutions)
    End Function

    Public Sub CreateNewTechnicien()
        _technicienEnCours = New Technicien
        _technicienSource = New Technicien
        ajout = True
        ChargerListes()
    End Sub
    Public Sub OpenTechnicien(technicienChoisi As Technicien, chargerLesListes As Boolean)
        _technicienSource = technicienChoisi
        _technicienEnCours = CType(technicienChoisi.Clone, Technicien)
        ajout = False
        If chargerLesListes Then ChargerListes()
    End Sub

    Private Sub ChargerListes()
        Dim code As Integer = _technicienSource.Code_technicien
        _technicienSource.ListePays = PaysViewModel.GetListeElements()
        _technicienSource.ListeLangues = LangueViewModel.GetListeElements()
        _technicienSource.ListeRegions = RegionModel.GetListeElements()
        Dim regions = (From source In TechnicienRepository.GetListeRegionsByTechnicien(code) Select source.Code_region).ToList
        For Each item In _technicienSource.ListeRegions
            item.Init(regions)
        Next
        _technicienSource.ListeAteliers = AtelierViewModel.GetListeElementsUtilise()
        Dim ateliers = (From source In TechnicienRepository.GetListeAteliersByTechnicien(code) Where Not source.Inactif Select source.Code_atelier).ToList
        For Each item In _technicienSource.ListeAteliers
            item.Init(ateliers)
        Next
        _technicienSource.ListePresentations = PresentationViewModel.GetListeElements
        Dim presentations = (From source In TechnicienRepository.GetListePresentationsByTechnicien(code) Where Not source.Inactif Select source.Code_presentation).ToList
        For Each item In _technicienSource.ListePresentations
            item.Init(presentations)
        Next
        _technicienSource.ListeModules = ModuleRegionalViewModel.GetListeElementsToTechnicien()
        Dim modules = (From source In ModuleRegionalViewModel.GetListeElementsByCodeTechnicien(code, True) Where Not source.Inactif Select source.Code_module_regional).ToList
        For Each item In _technicienSource.ListeModules
            item.Init(modules)
        Next
        _technicienSource.ListeProductions = ActionCalculViewModel.GetListeProductionsUtilise
        Dim actions = ActionCalculViewModel.GetListeElementsByTechnicien(code, CODE_REGION_BASE)
        For Each production In _technicienSource.ListeProductions
            production.ListeActionsCalcul = ActionCalculViewModel.GetListeActionCalculByProduction(production.Code_production)
            For Each element In production.ListeActionsCalcul
                Dim codeAction As Integer = element.Code_action_calcul
                Dim codeProduction As Integer = production.Code_production
                element.Etat.EstSelectionne = actions.Any(Function(a) a.Code_action_calcul = codeAction And a.Code_production = codeProduction And Not a.Inactif)
            Next
        Next
        _technicienEnCours.ListePays = _technicienSource.ListePays
        _technicienEnCours.ListeLangues = _technicienSource.ListeLangues
        _technicienEnCours.ListeRegions = CloneListe(_technicienSource.ListeRegions)
        _technicienEnCours.ListeAteliers = CloneListe(_technicienSource.ListeAteliers)
        _technicienEnCours.ListePresentations = CloneListe(_technicienSource.ListePresentations)
        _technicienEnCours.ListeModules = CloneListe(_technicienSource.ListeModules)
        _technicienEnCours.ListeProductions = CloneListe(_technicienSource.ListeProductions)
        RafraichitRegions()
    End Sub

    ''' <summary>
    ''' The selected regions are the visible, ticked ones.
    ''' </summary>
    Public Sub RafraichitRegions()
        _technicienEnCours.ListeRegionsSelectionnes = (From r In _technicienEnCours.ListeRegions Where r.Etat.EstSelectionne And r.Etat.Visible = Visibility.Visible Select r).ToList
    End Sub

    ''' <summary>
    ''' The presentations offered are those of the selected regions; workshops, modules and
    ''' calculation actions follow them.
    ''' </summary>
    Public Sub VerifierDisponibilitePresentations()
        Dim dispo As New List(Of Integer)
        For Each region In _technicienEnCours.ListeRegionsSelectionnes
            dispo.AddRange(From p In RegionModel.GetListePresentationDispo(region.Code_region) Select p.Code_presentation)
        Next
        For Each presentation In _technicienEnCours.ListePresentations
            presentation.VerifierDisponibilite(dispo, EditionRegionalPossible)
        Next
        RafraichitModel()
        VerifierDisponibiliteAteliers()
        VerifierDisponibiliteModules()
        VerifierDisponibiliteActionsCalcul()
    End Sub

    ''' <summary>
    ''' An inactive technician with no end date gets today's date.
    ''' </summary>
    Public Sub ValiderDateFin()
        If _technicienEnCours.Inactif And Not _technicienEnCours.Date_fin_activite.HasValue Then _technicienEnCours.Date_fin_activite = Date.Today
    End Sub

    Public Function ModificationApportee() As Boolean
        Return Not (_technicienEnCours.EstEgalMondial(_technicienSource) And _technicienEnCours.EstEgalRegional(_technicienSource))
    End Function

    Friend Function EnregistrerElement() As Boolean
        RafraichitRegions()
        If _technicienEnCours.ListeRegionsSelectionnes.Count = 0 Then
            MsgBox(Traduire("Vous devez indiquer au moins un client pour ce technicien !"), MsgBoxStyle.Information, Traduire("Erreur de saisie"))
            RaiseEvent OpenPageRegions()
            Return False
        End If
        If Not _technicienEnCours.Valider(Not ajout) Then Return False
        If ajout Then
            _technicienEnCours.SetCodeTechnicien()
            _technicienEnCours.Statut = StatutEnregistrement.Ajoute
            _technicienSource.CopyFrom(_technicienEnCours)
            If Not TechnicienRepository.AjouterElement(_technicienSource) Then Return False
        Else
            _technicienEnCours.Statut = StatutEnregistrement.AModifier
            _technicienSource.CopyFrom(_technicienEnCours)
            If Not TechnicienRepository.ModifierElement(_technicienSource) Then Return False
        End If
        Dim code As Integer = _technicienSource.Code_technicien
        TechnicienRepository.SauvegarderRegions(code, _technicienEnCours.ListeRegionsSelectionnes)
        TechnicienRepository.SauvegarderAteliers(code, _technicienEnCours.ListeAteliers)
        TechnicienRepository.SauvegarderPresentations(code, _technicienEnCours.ListePresentations)
        TechnicienRepository.SauvegarderModules(code, _technicienEnCours.ListeModules)
        TechnicienRepository.SauvegarderListeActionsCalcul(code, _technicienEnCours.ListeProductions)
        ajout = False
        Return True
    End Function

    ''' <summary>
    ''' Only administrators and developers delete; a technician still linked to a client is kept
    ''' (made inactive is the way out). With test set, nothing is deleted and the answer tells
    ''' whether every element could be.
    ''' </summary>
    Public Function SupprimerElement(elements As IList, Optional test As Boolean = False) As Boolean
        If Not EditionPossible Then Return False
        Try
            For Each technicien As Technicien In elements
                Dim lies = TechnicienRepository.GetListeRegionsByTechnicien(technicien.Code_technicien)
                If IsNothing(lies) OrElse lies.Count > 0 Then
                    If Not test Then FunctionsApplication.MsgBox(Traduire("Impossible de supprimer ", False, False, "") & technicien.NomPrenom & " : " & Traduire("un client au moins lui est rattaché !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return False
                End If
                If Not test Then db.Technicien.DeleteOnSubmit(technicien)
            Next
            If Not test Then db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Friend Overrides Function GetListeModulesDispo(listeSelectedPresentations As List(Of Integer)) As List(Of Integer)
        Return ModuleRegionalViewModel.GetListeModulesDispoByPresentations(listeSelectedPresentations)
    End Function
    Friend Overrides Function GetListeAteliersDispo(listeSelectedPresentations As List(Of Integer)) As List(Of Integer)
        Return AtelierViewModel.GetListeAteliersDispoByPresentations(listeSelectedPresentations)
    End Function
#End Region
End Class
