''' <summary>
''' Runs the edit session for one nutrient through two copies: a source copy that is written to the
''' database and an edited copy that is shown and compared against it. CreateNewNutriment or
''' OpenNutriment starts a session, sets the add flag and fills both copies' lists through
''' ChargerListes. EnregistrerElement then adds the nutrient, or modifies it through a regional or a
''' reference path chosen by the location given to SetLocation. After a save, the edited parameters
''' are cloned back into the source and the display order is refreshed. Save failures are logged and
''' pending updates are discarded.
''' </summary>
Public Class NutrimentModel
    Private _nutrimentEnCours As Nutriment 'affichage*
    Private _nutrimentSource As Nutriment 'sauvegarde*
    ''' <summary>
    ''' True only after CreateNewNutriment; OpenNutriment resets it, and EnregistrerElement reads it
    ''' to choose between adding and modifying.
    ''' </summary>
    Private ajout As Boolean = False
    ''' <summary>
    ''' Chooses the regional or reference path in ModifierElement and filters the parameters loaded
    ''' by ChargerParametres, so it should be set before OpenNutriment or CreateNewNutriment calls
    ''' ChargerListes.
    ''' </summary>
    Private location As Declarations.Location
    Friend Sub SetLocation(location As Declarations.Location)
        Me.location = location
    End Sub
    ''' <summary>
    ''' Stays Nothing until CreateNewNutriment or OpenNutriment has run.
    ''' </summary>
    Public ReadOnly Property GetNutrimentEnCours As Nutriment
        Get
            Return _nutrimentEnCours
        End Get
    End Property
    ''' <summary>
    ''' Also supplies the pick list of organic dosage nutrients in ChargerListeDosageOrganiques,
    ''' which uses the default of False.
    ''' </summary>
    Public Shared Function GetListeElements(Optional obsolete As Boolean = False) As List(Of Nutriment)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Return NutrimentRepository.GetListeElements(obsolete)
    End Function
    Public ReadOnly Property EditionPossible As Boolean
        Get
            If ADMINISTRATEUR Or DEVELOPPEUR Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property EditionRegionalPossible As Boolean
        Get
            If ADMINISTRATEUR Or DEVELOPPEUR Or EST_RESPONSABLE_REGION Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Validates with False, where a modification validates with True. If validation fails or the
    ''' repository insert returns False, nothing more is saved and False is returned. If saving the
    ''' lists throws, pending updates are discarded and False is returned.
    ''' </summary>
    Public Function AjouterElement() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If _nutrimentEnCours.Valider(False) Then
            ' The code must exist before SauvegarderListes, because translations, categories and
            ' parameters are all stored under Code_nutriment.
            _nutrimentEnCours.SetCodeNutriment()
            _nutrimentEnCours.Statut = 1

            'sauvegarde
            _nutrimentSource.CopyFrom(_nutrimentEnCours)
            'BD
            If NutrimentRepository.AjouterElement(_nutrimentSource) Then
                Try
                    SauvegarderListes()
                    Return True
                Catch ex As Exception
                    Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                    DiscardUpdates()
                End Try
            End If

        End If

        Return False

    End Function
    ''' <summary>
    ''' Translated name and abbreviation are written only for national managers, administrators and
    ''' developers. Categories and global parameters are saved for every caller. Any exception
    ''' propagates to the caller, which discards the updates.
    ''' </summary>
    Private Sub SauvegarderListes()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
            TraductionRepository.EnregistreDonneeTraduite(_nutrimentEnCours.Code_nutriment, _nutrimentEnCours.NomAffichage, "NUTRIMENT", "")
            TraductionRepository.EnregistreDonneeTraduite(_nutrimentEnCours.Code_nutriment, _nutrimentEnCours.AbbreviationAffichage, "NUTRIMENT", "ABBREVIATION")
        End If
        SauvegarderCategories()
        SauvegarderParametresMondiaux()
        ' A clone rather than a shared reference, so further edits to the shown copy do not reach
        ' the source and ModificationApportee sees no difference right after saving.
        _nutrimentSource.ParametreNutriment = CloneObjet(_nutrimentEnCours.ParametreNutriment)

        ' Display order is recomputed from the stored parameters, which were just saved. The
        ' source value is then copied onto the edited copy so both copies agree.
        RafraichitOrdreAffichageNutriments()
        _nutrimentEnCours.Ordre_affichage = Val(_nutrimentSource.Ordre_affichage)
        
    End Sub
    ''' <summary>
    ''' REGIONAL saves only the regional parameters; any other location saves the full reference
    ''' record.
    ''' </summary>
    Public Function ModifierElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If location = Declarations.Location.REGIONAL Then
            Return ModifierParametresRegionaux()
        Else
            Return ModifierElementReference()
        End If
    End Function

    ''' <summary>
    ''' Only the parameters are saved here, not the nutrient record, translations or categories. The
    ''' closing steps match the end of SauvegarderListes, so after a save the source and edited
    ''' parameters compare equal.
    ''' </summary>
    Private Function ModifierParametresRegionaux() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If _nutrimentEnCours.ValiderRegional() Then
            Try
                SauvegarderParametresRegionaux()

                _nutrimentSource.ParametreNutriment = CloneObjet(_nutrimentEnCours.ParametreNutriment)

                RafraichitOrdreAffichageNutriments()
                _nutrimentEnCours.Ordre_affichage = Val(_nutrimentSource.Ordre_affichage)
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                DiscardUpdates()
            End Try
        End If
        Return False
    End Function
    ''' <summary>
    ''' Status 2 is set before CopyFrom so the source carries it into the update.
    ''' </summary>
    Private Function ModifierElementReference() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If _nutrimentEnCours.Valider(True) Then
            _nutrimentEnCours.Statut = 2
            'sauvegarde
            _nutrimentSource.CopyFrom(_nutrimentEnCours)

            'BD
            Try
                'ajout dans le cas de problème dans la Base
                _nutrimentSource.Unite_mesureX = Nothing
                _nutrimentSource.NutrimentOrgX = Nothing

                NutrimentRepository.ModifierElement()
                SauvegarderListes()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                DiscardUpdates()
            End Try
        End If

        Return False

    End Function


    Private Sub SauvegarderParametresRegionaux()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        NutrimentRepository.SauvegarderParametresRegionaux(_nutrimentEnCours.Code_nutriment, _nutrimentEnCours.ParametreNutriment)
    End Sub

    Private Sub SauvegarderParametresMondiaux()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        NutrimentRepository.SauvegarderParametresMondiaux(_nutrimentEnCours.Code_nutriment, _nutrimentEnCours.ParametreNutriment)
    End Sub

    ''' <summary>
    ''' Each deletable nutrient is deleted as soon as it is checked, and the names of the others are
    ''' collected. Example: for the list [A deletable, B used in a product] with test False, A is
    ''' deleted, a message names B, and the result is True. With test True, A is still deleted, the
    ''' loop stops at B, the result is False, and no message is shown.
    ''' </summary>
    Public Function SupprimerElement(listeNutriments As List(Of Nutriment), Optional test As Boolean = False) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim nutrimentsNonSupprimable As String = ""
        Try

            For Each nutriment As Nutriment In listeNutriments
                'suppression 
                If NutrimentRepository.IsNutrimentSupprimable(nutriment) Then
                    NutrimentRepository.SupprimerNutriment(nutriment)
                Else
                    nutrimentsNonSupprimable &= nutriment.NomTraduction & vbNewLine
                    If test Then Return False
                End If
            Next

            ' Outside test mode the result is True even when some nutrients were blocked; only an
            ' exception gives False.
            If Not test Then
                If nutrimentsNonSupprimable <> "" Then
                    Dim MessageRetour = ""
                    If nutrimentsNonSupprimable <> "" Then MessageRetour = Traduire("Impossible de supprimer nutriments : ") & vbNewLine & nutrimentsNonSupprimable & vbNewLine & Traduire("il figure au moins dans un produit !") & vbNewLine

                    MsgBox(MessageRetour)
                Else
                    MsgBox(Traduire("Suppression effectuée !"))
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' Any exception, including one from a deletion, discards pending inserts and deletes
            ' before returning False.
            DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

    Friend Function EnregistrerElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' AjouterElement is used only when the session began with CreateNewNutriment.
        If ajout Then Return AjouterElement()
        Return ModifierElement()
    End Function

    ''' <summary>
    ''' ChargerParametres reads the source's Code_nutriment and the location, so the source must be
    ''' set first. Each loader catches its own exceptions, so one failed list leaves that list unset
    ''' while the later lists still load.
    ''' </summary>
    Public Sub ChargerListes()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ChargerParametres()
        ChargerListeCategories()
        ChargerListeUnites()
        ChargerListeDosageOrganiques()
    End Sub

    Public Sub ChargerParametres()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim param As ParametresNutriment = NutrimentRepository.GetElementsFormulationByCodeNutriment(_nutrimentSource.Code_nutriment, location)
            ' With no stored parameters for this location, a default NutrimentApplicationJALVELIO is
            ' used, so the edited copy never holds Nothing here.
            If IsNothing(param) Then
                _nutrimentSource.ParametreNutriment = New NutrimentApplicationJALVELIO
            Else
                _nutrimentSource.ParametreNutriment = param
            End If
            _nutrimentEnCours.ParametreNutriment = CloneObjet(_nutrimentSource.ParametreNutriment)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub


    ''' <summary>
    ''' Every category is loaded and initialised with the codes linked to this nutrient, and the
    ''' edited copy receives a cloned list. A failure is logged, and ListeCategories keeps whatever
    ''' value it held before.
    ''' </summary>
    Public Sub ChargerListeCategories()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim listeCodesCategories As List(Of Integer)
        Try


            _nutrimentSource.ListeCategories = CType(CategorieViewModel.GetListeElements, List(Of Categorie))

            listeCodesCategories = NutrimentCategorieRepository.GetListeElementsByNutriment(_nutrimentSource.Code_nutriment)
            For Each categorie As Categorie In _nutrimentSource.ListeCategories
                categorie.Init(listeCodesCategories)

                'pour assurer la compatibilité avec code utilisant cette classe (dossier, produit)
                If categorie.Code_categorie = 0 Then
                    categorie.Etat.EstActive = False
                    categorie.Etat.EstSelectionne = True
                End If
            Next

            _nutrimentEnCours.ListeCategories = CloneListe(_nutrimentSource.ListeCategories)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try

    End Sub

    Public Sub ChargerListeUnites()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            _nutrimentSource.ListeUnites = UniteMesureViewModel.GetListeElements()
            _nutrimentEnCours.ListeUnites = CloneListe(_nutrimentSource.ListeUnites)
            ' The selected unit is looked up in the cloned list, so it is an item of the edited
            ' copy's own list; it is Nothing when no unit has the nutrient's code.
            _nutrimentEnCours.Unite_mesureX = _nutrimentEnCours.ListeUnites.Where(Function(source) source.Code_unite_mesure = _nutrimentEnCours.Code_unite_mesure).FirstOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Public Sub ChargerListeDosageOrganiques()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' The list is filled from GetListeElements with its default of False.
            _nutrimentSource.ListeDosageOrganique = GetListeElements
            _nutrimentEnCours.ListeDosageOrganique = New List(Of Nutriment)
            For Each Nutr As Nutriment In _nutrimentSource.ListeDosageOrganique
                ' Each entry is cloned with CloneObjectOnly, so the edited list shares no items
                ' with the source list.
                _nutrimentEnCours.ListeDosageOrganique.Add(Nutr.CloneObjectOnly)
            Next

            ' Nothing when no nutrient in the list has the associated organic code.
            _nutrimentEnCours.NutrimentOrgX = _nutrimentEnCours.ListeDosageOrganique.Where(Function(source) source.Code_nutriment = _nutrimentEnCours.Code_nutriment_org_associe).FirstOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Public Sub SauvegarderCategories()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        NutrimentCategorieRepository.SauvegarderCategories(_nutrimentEnCours.Code_nutriment, _nutrimentEnCours.ListeCategories)
    End Sub

    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' True as soon as EstEgal reports any difference between the edited copy and the source.
        Return Not _nutrimentEnCours.EstEgal(_nutrimentSource)

    End Function
    ''' <summary>
    ''' Both copies start blank, the lists are loaded, and only then is SetDosageOrganique applied
    ''' to each copy.
    ''' </summary>
    Public Function CreateNewNutriment() As Nutriment
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        _nutrimentEnCours = New Nutriment
        _nutrimentSource = New Nutriment

        ajout = True
        ChargerListes()
        _nutrimentSource.SetDosageOrganique()
        _nutrimentEnCours.SetDosageOrganique()

        Return _nutrimentEnCours
    End Function

    Public Function OpenNutriment(nutrimentChoisi As Nutriment) As Nutriment
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        _nutrimentEnCours = New Nutriment
        ' The caller's object itself becomes the source, so a later save writes into it through
        ' CopyFrom.
        _nutrimentSource = nutrimentChoisi
        ajout = False
        _nutrimentSource.SetDosageOrganique()
        _nutrimentSource.InitNomaffichage()

        ' The copy is made before ChargerListes, so the lists on the edited copy are clones and
        ' the selections are resolved from those clones.
        _nutrimentEnCours.CopyFrom(_nutrimentSource)

        ChargerListes()

        Return _nutrimentEnCours
    End Function

    ''' <summary>
    ''' Every nutrient, obsolete ones included, takes its order from each parameter row with the
    ''' same code, so the last match wins. Example: parameters (5, order 3) and (5, order 7) give
    ''' nutrient 5 the order 7. The loop compares every nutrient with every parameter row, and a
    ''' nutrient with no matching row keeps its order.
    ''' </summary>
    Public Shared Sub RafraichitOrdreAffichageNutriments()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim ListeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElements(True)
            Dim ListeParametres As List(Of ParametresNutriment) = NutrimentRepository.GetElementsFormulation
            For I = 0 To ListeNutriments.Count - 1
                For J = 0 To ListeParametres.Count - 1
                    If ListeNutriments(I).Code_nutriment = ListeParametres(J).Code_nutriment Then ListeNutriments(I).Ordre_affichage = CInt(ListeParametres(J).Ordre_affichage)
                Next
            Next
            ' The new orders are written with db.SubmitChanges.
            db.SubmitChanges()
        Catch ex As Exception
            EcritLog(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodInfo.GetCurrentMethod.Name & ": " & ex.Message)
            EnvoieLog(True, False)
            ' Rethrown after logging, so the callers' own catch blocks run and discard their
            ' updates.
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' The mineral module of an application, as CDCMineralHelper.SetModuleRegional sets it for the
    ''' running one: Icownic stacks options or optimises the mineral to order, the others use Evremex.
    ''' </summary>
    Public Shared Function RenvoieCodeModuleMineral(codeApplication As Integer) As Integer
        If codeApplication = EnumsApplication.CodesApplicationJalvelio.Icownic Then
            If ModuleRegionalViewModel.EstGestionMineralCarteEmpilementActive() Then Return EnumsApplication.CodesModulesRegionaux.MineralALaCarteEmpilement
            Return EnumsApplication.CodesModulesRegionaux.MineralALaCarteOptimisation
        End If
        Return EnumsApplication.CodesModulesRegionaux.Evremex
    End Function

End Class
