''' <summary>
''' Edits the single regional margin through a pair of objects: the stored _elementSource and the
''' working copy _elementEnCours. ChargerMarge loads the margin, and Modifier or Ajouter prepares
''' the two objects. Enregistrer validates the copy, copies it onto the source and then adds or
''' updates the margin through the margin repository.
''' </summary>
Public Class EvremexMargeRegionalModel
    Private _elementSource As EvremexMargeRegional
    Private _elementEnCours As EvremexMargeRegional

#Region "ElementEnCours"
    Public Property ElementEnCours() As EvremexMargeRegional
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexMargeRegional)
            ' The copy is replaced only when IsEquals reports a difference.
            If Not FunctionsApplication.IsEquals(_elementEnCours, value) Then
                _elementEnCours = value

        End If
        End Set
    End Property
#End Region

#Region "Accesseurs"
    Friend Function ChargerMarge() As EvremexMargeRegional
        ' The repository returns one margin object rather than a list.
        Return BaseRepository.EvremexRegionalMargeRepository.GetMarge()
        End Function

    Public Function ModificationsApportee() As Boolean
        ' This needs Modifier or Ajouter to have run first.
        Return Not _elementEnCours.EstEgal(_elementSource)
    End Function


#End Region

#Region "Enregistrement"

    Friend Function Enregistrer() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Valider() Then
            _elementSource.CopyFrom(_elementEnCours)
            ' The repository calls' results are not checked here; once Valider passes, the method
            ' returns True.
            If Not _elementSource.IsModification Then
                ' Ajout
                BaseRepository.EvremexRegionalMargeRepository.AjouterMarge(_elementSource)
            Else
                ' Modification
                BaseRepository.EvremexRegionalMargeRepository.ModifierMarge(_elementSource)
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

#Region "Gestion Marge"

    Friend Function Modifier(ByVal elementSelectionne As EvremexMargeRegional) As EvremexMargeRegional
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The selected margin remains the source, so saving writes back into that instance.
        _elementSource = elementSelectionne
        _elementEnCours = New EvremexMargeRegional()
        _elementEnCours.CopyFrom(_elementSource)
        Return _elementEnCours
    End Function

    Friend Function Ajouter() As EvremexMargeRegional
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Both objects start fresh, and the source's IsModification then routes the save to
        ' AjouterMarge.
        _elementEnCours = New EvremexMargeRegional()
        _elementSource = New EvremexMargeRegional()
        Return _elementEnCours
    End Function

#End Region

End Class
