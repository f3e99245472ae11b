''' <summary>
''' Manages editing of regional zone records through two instances: the source record and a working
''' copy the page changes freely. Calling Modifier (existing record) or Ajouter (new record) sets
''' both and must come before ModificationsApportee, Valider or Enregistrer. A save runs only after
''' the working copy's Valide check; it copies the edits onto the source, then the repository adds
''' or modifies it according to the source's IsModification flag. Listing and deleting use the
''' repository directly.
''' </summary>
Public Class EvremexZoneRegionalModel

    ''' <summary>
    ''' The zone passed to Modifier, by reference, or a blank one from Ajouter; Enregistrer writes
    ''' the validated edits into it.
    ''' </summary>
    Private _elementSource As EvremexZoneRegional
    ''' <summary>
    ''' Separate instance edited by the page, compared with the source to detect changes.
    ''' </summary>
    Private _elementEnCours As EvremexZoneRegional

    Property ElementEnCours As EvremexZoneRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As EvremexZoneRegional)
            ' The field changes only when the new value differs by IsEquals.
            If Not FunctionsApplication.IsEquals(_elementEnCours, value) Then
                _elementEnCours = value
            End If
        End Set
    End Property

#Region "Listes"
    ''' <summary>
    ''' Charge la liste demandé par la page Current dans le tableau de la page
    ''' </summary>
    Friend Function ChargerListezone() As List(Of EvremexZoneRegional)
        Return BaseRepository.EvremexRegionalZoneRepository.GetListeZone
    End Function

#End Region

    Public Function ModificationsApportee() As Boolean
        ' Returns True when the working zone differs from the source zone.
        Return _elementEnCours.EstEgal(_elementSource) = False
    End Function
    Friend Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Saving is refused, with False returned, when the working copy is not valid; the source
        ' stays unchanged.
        If (Valider()) Then
            _elementSource.CopyFrom(_elementEnCours)
            ' IsModification on the source decides between AjouterZone and ModifierZone.
            If (Not _elementSource.IsModification) Then
                BaseRepository.EvremexRegionalZoneRepository.AjouterZone(_elementSource)
            Else
                BaseRepository.EvremexRegionalZoneRepository.ModifierZone(_elementSource)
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

    Friend Function Modifier(ByVal elementSelectionne As EvremexZoneRegional) As EvremexZoneRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        _elementSource = elementSelectionne
        _elementEnCours = New EvremexZoneRegional
        ' The working copy starts equal to the selection, so ModificationsApportee is False until
        ' the page edits it.
        _elementEnCours.CopyFrom(_elementSource)
        Return _elementEnCours
    End Function

    Friend Function Ajouter() As EvremexZoneRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _elementEnCours = New EvremexZoneRegional
        ' Two blanks: the working copy for the page, the source to receive it on save.
        _elementSource = New EvremexZoneRegional
        Return _elementEnCours
    End Function

    Friend Function Supprmer(ByVal elementSelectionne As EvremexZoneRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Without an explicit element, the zone being edited is the one deleted.
        If IsNothing(elementSelectionne) Then
            Return BaseRepository.EvremexRegionalZoneRepository.SupprimerZone(_elementSource)
        Else
            Return BaseRepository.EvremexRegionalZoneRepository.SupprimerZone(elementSelectionne)
        End If
    End Function
End Class
