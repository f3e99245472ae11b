' An abstract base for access-rights screens that caches one DroitsDAccessTable and updates the
' display state of its presentations, ateliers, productions and calculation actions.
' RafraichitModel must run first, because the other methods read the cached element and only
' RenvoieListePresentationsSelected checks it for Nothing. Subclasses turn the selected
' presentation codes into available module and atelier codes. Each item then receives those codes
' with EditionPossible through its VerifierDisponibilite. Selection cascades downward: selected,
' visible presentations decide the ateliers, and selected, visible ateliers decide the
' productions.
Option Strict On
Option Explicit On 
Imports System.Reflection
Imports System.Windows

Public MustInherit Class DroitsDAccessModel
    Inherits BaseModeleParametrage

#Region "Propriétés"
    ''' <summary>
    ''' This field is set only by RafraichitModel and stays Nothing until that method is called.
    ''' </summary>
    Private _elementEnCours As DroitsDAccessTable

    Public Overloads MustOverride Function GetElementEnCours() As DroitsDAccessTable

    Public MustOverride ReadOnly Property EditionPossible() As Boolean
#End Region

#Region "Constructeur"
    Protected Sub New()

    End Sub
#End Region

#Region "Méthodes diverses"
    Public Overloads Sub RafraichitModel()
        ' Replacing the cached element means that later checks work on the items returned by the
        ' subclass.
        _elementEnCours = GetElementEnCours()
    End Sub

    Friend Function ChargerListeActionsCalculUtilise() As List(Of ActionCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim liste As List(Of ActionCalcul)
        ' The cast requires GetListeElements to return a List(Of ActionCalcul) at run time,
        ' otherwise it throws.
        liste = CType(ActionCalculViewModel.GetListeElements, List(Of ActionCalcul))
        Return liste
    End Function
#End Region

#Region "Méthodes publiques"
    Friend Sub VerifierDisponibiliteModules()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim listeSelectedPresentations As List(Of Integer) = RenvoieListePresentationsSelected()

        ' Codes come from the subclass's mapping of the currently selected and visible
        ' presentations.
        Dim listeLicencesCommandeesParPresentations As List(Of Integer) = GetListeModulesDispo(listeSelectedPresentations)

        For Each iModule As IModuleRegionalElement In _elementEnCours.ListeModules
            iModule.VerifierDisponibilite(listeLicencesCommandeesParPresentations, EditionPossible)
        Next

    End Sub

    Friend Sub VerifierDisponibiliteAteliers()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        'Récupère la liste des choix du client
        Dim listeSelectedPresentations As List(Of Integer) = RenvoieListePresentationsSelected()

        Dim listeLicencesCommandeesParPresentations As List(Of Integer) = GetListeAteliersDispo(listeSelectedPresentations)

        For Each atelier As Atelier In _elementEnCours.ListeAteliers
            atelier.VerifierDisponibilite(listeLicencesCommandeesParPresentations, EditionPossible)
        Next

    End Sub

    Friend MustOverride Function GetListeModulesDispo(ByVal listeSelectedPresentations As List(Of Integer)) As List(Of Integer)
    Friend MustOverride Function GetListeAteliersDispo(ByVal listeSelectedPresentations As List(Of Integer)) As List(Of Integer)

    Public Sub CacherListesIcownic()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)


        ' Only ateliers and productions are hidden and unselected; presentations keep their state.
        ' Afterwards RenvoieListeAteliersSelected yields an empty list.
        For Each atelier As Atelier In _elementEnCours.ListeAteliers
            atelier.Etat.Visible = Visibility.Collapsed
            atelier.Etat.EstSelectionne = False
        Next

        For Each production As Production In _elementEnCours.ListeProductions
            production.Etat.Visible = Visibility.Collapsed
            production.Etat.EstSelectionne = False
        Next
    End Sub

    Friend Function RenvoieListePresentationsSelected() As List(Of Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If IsNothing(_elementEnCours) Then
            Return New List(Of Integer)
        Else
            ' A presentation counts only when it is both selected and visible, so a selected but
            ' collapsed one is ignored.
            Return (From source In _elementEnCours.ListePresentations
                Where source.Etat.EstSelectionne And source.Etat.Visible = Visibility.Visible
                Select source.Code_presentation).ToList
        End If
    End Function

    Friend Sub VerifierDisponibiliteActionsCalcul()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim listeAteliersSelected As List(Of Integer) = RenvoieListeAteliersSelected()

        ' The productions available for the selected, visible ateliers decide which productions
        ' are shown.
        Dim listeProductionsDispoByAtelier As List(Of Integer) = ProductionViewModel.GetListeProductionsDispoByAtelier(listeAteliersSelected)
        For Each production As Production In _elementEnCours.ListeProductions
            ' Visible calculation actions are activated only when the production's check returns
            ' True. Actions that are hidden, or that belong to productions returning False, keep
            ' their current EstActive.
            If production.VerifierDisponibilite(listeProductionsDispoByAtelier, EditionPossible) Then
                For Each actionCalcul As ActionCalcul In production.ListeActionsCalcul
                    If actionCalcul.Etat.Visible = Visibility.Visible Then
                        actionCalcul.Etat.EstActive = True
                    End If

                Next
            End If
        Next


    End Sub

    Private Function RenvoieListeAteliersSelected() As List(Of Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' This has no Nothing guard, so it needs RafraichitModel to have loaded the element.
        Return (From source In _elementEnCours.ListeAteliers
            Where source.Etat.EstSelectionne And source.Etat.Visible = Visibility.Visible
            Select source.Code_atelier).ToList
    End Function


#End Region

End Class
