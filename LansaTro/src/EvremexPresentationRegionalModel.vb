''' <summary>
''' Backs the edit page for regional presentation records by keeping two instances: _elementSource,
''' the record as selected or a fresh blank, and _elementEnCours, the working copy the page edits.
''' Modifier or Ajouter must run first, since ModificationsApportee, Valider and Enregistrer all
''' read these fields without a null check. Enregistrer validates the working copy, copies it onto
''' the source, and then either inserts or updates through the repository depending on the source's
''' IsModification flag. Listing and deleting go straight to the repository and do not need the
''' working state, except when Supprmer is called with Nothing.
''' </summary>
Public Class EvremexPresentationRegionalModel

    ''' <summary>
    ''' After Modifier this is the very object the caller selected, not a copy, so the CopyFrom in
    ''' Enregistrer writes the edits into that same instance; after Ajouter it is a new blank
    ''' record.
    ''' </summary>
    Private _elementSource As EvremexPresentationRegional
    ''' <summary>
    ''' Working copy bound to the page; after Modifier or Ajouter it is always a separate instance
    ''' from _elementSource, so edits stay apart until Enregistrer.
    ''' </summary>
    Private _elementEnCours As EvremexPresentationRegional

    Property ElementEnCours As EvremexPresentationRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As EvremexPresentationRegional)
            ' Only a value that IsEquals judges different replaces the field, so assigning an
            ' equal value keeps the instance already held.
            If Not FunctionsApplication.IsEquals(_elementEnCours, value) Then
                _elementEnCours = value
            End If
        End Set
    End Property

#Region "Listes"
    ''' <summary>
    ''' Charge la liste demandé par la page Current dans le tableau de la page
    ''' </summary>
    Friend Function ChargerListePresentation() As List(Of EvremexPresentationRegional)
        Return BaseRepository.EvremexRegionalPresentationRepository.GetListePresentation
    End Function

#End Region

    Public Function ModificationsApportee() As Boolean
        ' True as soon as the working copy no longer equals the source; after Ajouter this
        ' compares against an empty record.
        Return _elementEnCours.EstEgal(_elementSource) = False
    End Function
    Friend Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Copying back happens only after validation, so a refused save leaves the source as it
        ' was and returns False.
        If (Valider()) Then
            _elementSource.CopyFrom(_elementEnCours)
            ' The source's own IsModification flag picks between inserting a new presentation and
            ' updating the existing one.
            If (Not _elementSource.IsModification) Then
                BaseRepository.EvremexRegionalPresentationRepository.AjouterPresentation(_elementSource)
            Else
                BaseRepository.EvremexRegionalPresentationRepository.ModifierPresentation(_elementSource)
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

    Friend Function Modifier(ByVal elementSelectionne As EvremexPresentationRegional) As EvremexPresentationRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The selected element is kept by reference; the working copy below is a new object filled
        ' from it, so cancelled edits never reach the selected item.
        _elementSource = elementSelectionne
        _elementEnCours = New EvremexPresentationRegional
        _elementEnCours.CopyFrom(_elementSource)
        Return _elementEnCours
    End Function

    Friend Function Ajouter() As EvremexPresentationRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _elementEnCours = New EvremexPresentationRegional
        ' Both instances start blank, so nothing counts as changed until the page edits the
        ' working copy.
        _elementSource = New EvremexPresentationRegional
        Return _elementEnCours
    End Function

    Friend Function Supprmer(ByVal elementSelectionne As EvremexPresentationRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' With no argument, the record deleted is the current source, that is, the one last passed
        ' to Modifier or created by Ajouter.
        If IsNothing(elementSelectionne) Then
            Return BaseRepository.EvremexRegionalPresentationRepository.SupprimerPresentation(_elementSource)
        Else
            Return BaseRepository.EvremexRegionalPresentationRepository.SupprimerPresentation(elementSelectionne)
        End If
    End Function
End Class
