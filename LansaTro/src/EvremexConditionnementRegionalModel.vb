''' <summary>
''' Edits one regional packaging entry through a pair of objects: the stored _elementSource and the
''' working copy _elementEnCours. Modifier or Ajouter sets both objects, and ModificationsApportee
''' compares them. Enregistrer validates the copy, copies it onto the source and then inserts or
''' updates it through the regional repository.
''' </summary>
Public Class EvremexConditionnementRegionalModel
    Private _elementSource As EvremexConditionnementRegional
    Private _elementEnCours As EvremexConditionnementRegional

#Region "ElementEnCours"
    Public Property ElementEnCours() As EvremexConditionnementRegional
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexConditionnementRegional)
            ' The copy is replaced only when IsEquals reports a difference.
            If Not FunctionsApplication.IsEquals(_elementEnCours, value) Then
                _elementEnCours = value

        End If
        End Set
    End Property
#End Region

#Region "Accesseurs"
    Friend Function ChargerListeConditionnement() As List(Of EvremexConditionnementRegional)
        ' This loads the full packaging list, unlike CDCTarifModel, which asks for the available
        ' packagings.
        Return BaseRepository.EvremexRegionalRepository.GetListeConditionnement()
        End Function

    Public Function ModificationsApportee() As Boolean
        ' This needs Modifier or Ajouter to have run, so that both objects are set.
        Return Not _elementEnCours.EstEgal(_elementSource)
    End Function


#End Region

#Region "Enregistrement"

    Friend Function Enregistrer() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Valider() Then
            ' The repository receives the source instance once the edits have been copied onto it.
            _elementSource.CopyFrom(_elementEnCours)
            ' IsModification on the source picks insert or update, and a False result from the
            ' repository is passed back to the caller.
            If Not _elementSource.IsModification Then
                ' Ajout
                If Not BaseRepository.EvremexRegionalRepository.AjouterConditionnement(_elementSource) Then Return False
            Else
                ' Modification
                If Not BaseRepository.EvremexRegionalRepository.ModifierConditionnement(_elementSource) Then Return False
            End If
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Validation"

    Friend Function Valider() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return _elementEnCours.Valide()
    End Function

#End Region

#Region "Gestion Conditionnements"

    Friend Function Modifier(ByVal elementSelectionne As EvremexConditionnementRegional) As EvremexConditionnementRegional
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The selected object stays the source, so a successful save updates that same instance.
        _elementSource = elementSelectionne
        _elementEnCours = New EvremexConditionnementRegional()
        _elementEnCours.CopyFrom(_elementSource)
        Return _elementEnCours
    End Function

    Friend Function Ajouter() As EvremexConditionnementRegional
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Both objects start fresh for a new entry.
        _elementEnCours = New EvremexConditionnementRegional()
        _elementSource = New EvremexConditionnementRegional()
        Return _elementEnCours
    End Function

    Friend Function Supprmer(ByVal elementSelectionne As EvremexConditionnementRegional) As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' With no selection given, the current source is deleted instead.
        If IsNothing(elementSelectionne) Then
            Return BaseRepository.EvremexRegionalRepository.SupprimerConditionnement(_elementSource)
        Else
            Return BaseRepository.EvremexRegionalRepository.SupprimerConditionnement(elementSelectionne)
        End If
    End Function

#End Region

End Class
