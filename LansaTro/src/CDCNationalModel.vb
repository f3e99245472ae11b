''' <summary>
''' Edits a national specification (CDC) through two objects: _elementSource holds the stored record
''' and _elementEnCours is the working copy the screen edits. Modifier or Ajouter must run first;
''' each sets both fields and then calls the inherited ChargerListes. ModificationsApportee compares
''' the two objects. Enregistrer validates the working copy, copies it onto the source, inserts or
''' updates the source through the national repository, and then saves the lists. The save and
''' delete overrides for productions and nutrients all key on the source's Code_evremex_CDC. The
''' copy methods pull lists from another model's working copy.
''' </summary>
Public Class CDCNationalModel
    Inherits CDCCommunModel

#Region "Propriétés"
    Private _elementSource As EvremexCDCNational
    Private _elementEnCours As EvremexCDCNational
    Public Property ElementEnCours() As EvremexCDCNational
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexCDCNational)
            ' The working copy is replaced only when FunctionsApplication.IsEquals reports a
            ' difference, and no change notification is raised here.
            If Not FunctionsApplication.IsEquals(_elementEnCours, value) Then _elementEnCours = value
        End Set
    End Property
#End Region

#Region "Accesseurs"

    Friend Overrides Function ChargerListeCDC() As System.Collections.Generic.IEnumerable(Of LansaTro.EvremexCDCCommun)
        Return BaseRepository.CDCNationalRepository.GetListeCDC()
    End Function

    Public Overrides Function ModificationsApportee() As Boolean
        ' Both fields are filled only by Modifier or Ajouter, so one of them must have run before
        ' this comparison.
        Return Not _elementEnCours.EstEgal(_elementSource)
    End Function

#End Region

#Region "Enregistrement"

    Friend Overrides Function Enregistrer() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Valider() Then
            ' The edits are moved onto the source object, so the repository call below writes the
            ' source instance rather than the working copy.
            _elementSource.CopyFrom(_elementEnCours)
            ' The source's IsModification chooses between insert and update; a repository failure
            ' returns False before any list is saved.
            If Not _elementSource.IsModification Then
                ' Ajout
                If Not BaseRepository.CDCNationalRepository.AjouterCDC(_elementSource) Then Return False
            Else
                ' Modification
                If Not BaseRepository.CDCNationalRepository.ModifierCDC(_elementSource) Then Return False
            End If
            ' The productions and nutrients are keyed on _elementSource.Code_evremex_CDC, so
            ' they are saved only after the CDC row itself is written.
            EnregistrerListes()
            Return True
        Else
            Return False
        End If
    End Function
    Friend Overrides Sub SauvegarderProductions()
        ' The working copy's productions are saved, not the source's, under the source's CDC code.
        BaseRepository.CDCNationalRepository.SauvegarderListeProductions(_elementSource.Code_evremex_CDC, Me.ElementEnCours.ListeProductions)
    End Sub

    Friend Overrides Sub SupprimerProductions()
        BaseRepository.CDCNationalRepository.SupprimerProductions(_elementSource.Code_evremex_CDC)
    End Sub

    Friend Overrides Sub SauvegarderNutriments()
        BaseRepository.CDCNationalRepository.SauvegarderListeNutriments(_elementSource.Code_evremex_CDC, Me.ElementEnCours.ListeNutriments)
    End Sub

    Friend Overrides Sub SupprimerNutriments()
        BaseRepository.CDCNationalRepository.SupprimerNutriments(_elementSource.Code_evremex_CDC)
    End Sub

#End Region

#Region "Validation"

    Friend Overrides Function Valider() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Validation is delegated to the entity, which receives the base model's HorsRation
        ' setting.
        Return _elementEnCours.Valide(Me.HorsRation)
    End Function

#End Region

#Region "Gestion CDC"


    Friend Overrides Function Modifier(ByVal elementSelectionne As LansaTro.EvremexCDCCommun) As LansaTro.EvremexCDCCommun
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The caller's selected object becomes the source, so Enregistrer later writes back into
        ' that same instance; edits go to a fresh copy until then.
        _elementSource = elementSelectionne
        _elementEnCours = New EvremexCDCNational()
        _elementEnCours.CopyFrom(_elementSource)
        ChargerListes()
        Return _elementEnCours
    End Function

    Friend Overrides Function Ajouter() As LansaTro.EvremexCDCCommun
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' For a new CDC both objects start empty, and the source's IsModification then decides the
        ' insert path in Enregistrer.
        _elementSource = New EvremexCDCNational()
        _elementEnCours = New EvremexCDCNational()
        ChargerListes()
        Return _elementEnCours
    End Function

    Friend Overrides Sub ChargerListeNutriments()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' One row is built per nutrient from the common repository, and then the CDC's stored
            ' bounds are overlaid. Example: the full list holds A, B and C, and the CDC stores
            ' only B with Mini 2 and Maxi 5. The result has three rows, and only B has its bounds
            ' set. A stored nutrient that is missing from the full list is dropped.
            Dim allNutriments = BaseRepository.CDCCommunRepository.GetListeAllNutriments()
            Dim listeMinColNutriments = New List(Of EvremexCDCNutrimentCommun)()

            For Each nut In allNutriments
                Dim colNut = New EvremexCDCNutrimentCommun() With {.Code_nutriment = nut.Code_nutriment, .NutrimentX = nut}
                listeMinColNutriments.Add(colNut)
            Next
            ' On a les minicolonnes pour tous les nutriments  ! On rempli les min maxi


            Dim ListeNutrimentsCDC = BaseRepository.CDCNationalRepository.GetNutrimentsCDC(_elementSource)
            For Each minCol In listeMinColNutriments

                ' Every CDC entry is scanned for each nutrient; if a code appears twice in the CDC
                ' list, the last match sets the bounds.
                For Each elem In ListeNutrimentsCDC
                    If minCol.Code_nutriment = elem.Code_nutriment Then
                        minCol.Mini = elem.Mini
                        minCol.Maxi = elem.Maxi
                    End If
                Next
            Next

            ' The source and the working copy each receive their own CloneListe result, built from
            ' the same rows.
            _elementSource.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(listeMinColNutriments)
            _elementEnCours.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(listeMinColNutriments)
        Catch ex As Exception
            ' Any exception is reported through ErrorMessage and swallowed, so the lists may be
            ' left unset or only partly set.
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Friend Overrides Sub ChargerListeProductions()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            _elementSource.ListeProductions = BaseRepository.CDCCommunRepository.GetListeAllProductions()
            Dim listeProd = BaseRepository.CDCNationalRepository.GetCodesProductionCDC(_elementSource)
            'On initie la list prod
            For Each prod In _elementSource.ListeProductions
                ' Each production from the full list is initialised against the production codes
                ' linked to this CDC.
                prod.Init(listeProd)
            Next
            _elementSource.ListeProductions = CloneListe(Of Production)(_elementSource.ListeProductions)
            _elementEnCours.ListeProductions = CloneListe(Of Production)(_elementSource.ListeProductions)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub


    Friend Overrides Function Supprmer(ByVal elementSelectionne As LansaTro.EvremexCDCCommun) As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The lists are removed first, and the CDC row is deleted only if that succeeds; otherwise
        ' the function ends without a Return and yields False, the Boolean default.
        _elementSource = elementSelectionne
        If SupprimerListes() Then
            Return BaseRepository.CDCNationalRepository.SupprimerCDC(_elementSource)
        End If
    End Function

#Region "modules de chargement"
    ''' <summary>
    ''' Copie des listes depuis le modele National
    ''' </summary>
    Friend Overrides Sub CopierDepuisModeleNational(ByVal modele As CDCNationalModel)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Only the working copy's lists are replaced, with clones of the other model's working
        ' lists; the source is left as loaded.
        Me.ElementEnCours.ListeProductions = CloneListe(Of Production)(modele.ElementEnCours.ListeProductions)
        Me.ElementEnCours.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(modele.ElementEnCours.ListeNutriments)
    End Sub
    ''' <summary>
    ''' Copie des listes depuis le modele Regional
    ''' </summary>
    Friend Overrides Sub CopierDepuisModeleRegional(ByVal modele As CDCRegionalModel)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' A regional model's productions and nutrients are copied here, but its product list is
        ' not.
        Me.ElementEnCours.ListeProductions = CloneListe(Of Production)(modele.ElementEnCours.ListeProductions)
        Me.ElementEnCours.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(modele.ElementEnCours.ListeNutriments)
    End Sub



#End Region


#End Region

End Class
