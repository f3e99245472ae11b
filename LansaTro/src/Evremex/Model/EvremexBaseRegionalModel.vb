' Manages adding, editing, saving and deleting a regional base by keeping an original
' (_elementSource) and a working copy (_elementEnCours). Ajouter or Modifier must be called first,
' since they set both fields that ModificationsApportee, Valider and Enregistrer read. Enregistrer
' copies the working copy back into the original and sends it to the repository as an add or an
' update. Supprmer first asks FormuleController whether the base may be deleted.
Namespace Evremex.Model
Public Class EvremexBaseRegionalModel

    Private _elementSource As Evremex.DAO.EvremexBaseRegional
    Private _elementEnCours As Evremex.DAO.EvremexBaseRegional

    Public Property ElementEnCours As Evremex.DAO.EvremexBaseRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As Evremex.DAO.EvremexBaseRegional)
            If Not IsEquals(_elementEnCours, value) Then
                _elementEnCours = value
            End If
        End Set
    End Property

    Friend Function ChargerListeBase() As List(Of Evremex.DAO.EvremexBaseRegional)
        Return Evremex.Repository.EvremexRegionalBaseRepository.GetListeBase()
    End Function

    Public Function ModificationsApportee() As Boolean
        ' True when the working copy differs from the original per EstEgal.
        Return Not _elementEnCours.EstEgal(_elementSource)
    End Function

    Friend Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Valider() Then
            ' The original is updated in place before the repository call, so callers holding it
            ' see the edits.
            _elementSource.CopyFrom(_elementEnCours)
            ' IsModification on the original chooses between AjouterBase and ModifierBase.
            If Not _elementSource.IsModification Then
                Evremex.Repository.EvremexRegionalBaseRepository.AjouterBase(_elementSource)
            Else
                Evremex.Repository.EvremexRegionalBaseRepository.ModifierBase(_elementSource)
            End If
            ' False is returned only when validation fails.
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return _elementEnCours.Valide()
    End Function

    Friend Function Modifier(elementSelectionne As Evremex.DAO.EvremexBaseRegional) As Evremex.DAO.EvremexBaseRegional
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _elementSource = elementSelectionne
        ' A fresh object receives a copy, so edits stay off the selected element until Enregistrer
        ' copies them back.
        _elementEnCours = New Evremex.DAO.EvremexBaseRegional
        _elementEnCours.CopyFrom(_elementSource)
        Return _elementEnCours
    End Function

    Friend Function Ajouter() As Evremex.DAO.EvremexBaseRegional
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _elementEnCours = New Evremex.DAO.EvremexBaseRegional
        ' Both objects start empty, so ModificationsApportee compares two new instances until the
        ' working copy is edited.
        _elementSource = New Evremex.DAO.EvremexBaseRegional
        Return _elementEnCours
    End Function

    Friend Function Supprmer(elementSelectionne As Evremex.DAO.EvremexBaseRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim elementASupprimer As Evremex.DAO.EvremexBaseRegional
        ' With no selection, the element loaded by Ajouter or Modifier is deleted instead.
        If Not IsNothing(elementSelectionne) Then
            elementASupprimer = elementSelectionne
        Else
            elementASupprimer = _elementSource
        End If
        If Me.ValiderSuppressionPossible(elementASupprimer) Then
            Return Evremex.Repository.EvremexRegionalBaseRepository.SupprimerBase(elementASupprimer)
        Else
            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Impossible de supprimer cette base, une formule au moins en fait partie !", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

    End Function

    Private Function ValiderSuppressionPossible(elementASupprimer As Evremex.DAO.EvremexBaseRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim _repository As Evremex.Repository.IEvremexRepository = EvremexService.RenvoieRepository()

        Dim formuleController As New FormuleController(_repository)
        ' Deletion proceeds only when IsBaseSupprimable returns True; otherwise Supprmer shows the
        ' translated message and returns False.
        Dim ExisteFormule As Boolean = formuleController.IsBaseSupprimable(elementASupprimer.Code_evremex_base_regional)
        Return ExisteFormule
    End Function
End Class
End Namespace
