''' <summary>
''' Backs the edit page for regional tonnage records by pairing an original record (_elementSource)
''' with an editable copy (_elementEnCours). Modifier or Ajouter must be called before any check or
''' save, because those methods dereference both fields directly. Saving validates the copy, copies
''' it onto the original, and then has the repository add or update it according to the original's
''' IsModification flag. Loading the list and deleting go straight to the repository.
''' </summary>
Public Class EvremexTonnageRegionalModel

    ''' <summary>
    ''' Holds the selected tonnage by reference after Modifier, so a successful Enregistrer also
    ''' changes the caller's object; after Ajouter it is an empty instance.
    ''' </summary>
    Private _elementSource As EvremexTonnageRegional
    ''' <summary>
    ''' Edited by the page and kept distinct from the source, so the source changes only when
    ''' Enregistrer runs.
    ''' </summary>
    Private _elementEnCours As EvremexTonnageRegional

    Property ElementEnCours As EvremexTonnageRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As EvremexTonnageRegional)
            ' An assignment that IsEquals considers equal to the current value is ignored, leaving
            ' the existing instance in place.
            If Not FunctionsApplication.IsEquals(_elementEnCours, value) Then
                _elementEnCours = value
            End If
        End Set
    End Property

#Region "Listes"
    ''' <summary>
    ''' Charge la liste demandé par la page Current dans le tableau de la page
    ''' </summary>
    Friend Function ChargerListeTonnage() As List(Of EvremexTonnageRegional)
        Return BaseRepository.EvremexRegionalTonnageRepository.GetListeTonnage
    End Function

#End Region

    Public Function ModificationsApportee() As Boolean
        ' Any difference between the edited copy and the original means unsaved changes.
        Return _elementEnCours.EstEgal(_elementSource) = False
    End Function
    Friend Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Failed validation returns False before the copy-back, so neither the original nor the
        ' repository is touched.
        If (Valider()) Then
            _elementSource.CopyFrom(_elementEnCours)
            ' The insert or update branch is chosen by the flag on the original after it has
            ' received the edits.
            If (Not _elementSource.IsModification) Then
                BaseRepository.EvremexRegionalTonnageRepository.AjouterTonnage(_elementSource)
            Else
                BaseRepository.EvremexRegionalTonnageRepository.ModifierTonnage(_elementSource)
            End If
            Return True
        Else
            Return False
        End If

    End Function

    Friend Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return _elementEnCours.Valide
    End Function

    Friend Function Modifier(ByVal elementSelectionne As EvremexTonnageRegional) As EvremexTonnageRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        _elementSource = elementSelectionne
        _elementEnCours = New EvremexTonnageRegional
        ' Filling a fresh object from the selection means the page never edits the selected
        ' tonnage directly.
        _elementEnCours.CopyFrom(_elementSource)
        Return _elementEnCours
    End Function

    Friend Function Ajouter() As EvremexTonnageRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _elementEnCours = New EvremexTonnageRegional
        ' A new source lets Enregistrer use the same copy-back and insert path as for an existing
        ' record.
        _elementSource = New EvremexTonnageRegional
        Return _elementEnCours
    End Function

    Friend Function Supprmer(ByVal elementSelectionne As EvremexTonnageRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Passing Nothing deletes the record currently being edited instead of a row picked in the
        ' list.
        If IsNothing(elementSelectionne) Then
            Return BaseRepository.EvremexRegionalTonnageRepository.SupprimerTonnage(_elementSource)
        Else
            Return BaseRepository.EvremexRegionalTonnageRepository.SupprimerTonnage(elementSelectionne)
        End If
    End Function
End Class
