' Holds the economic reference values of one production, level and breed as two parallel lists:
' stored or newly built entries, and editable copies. Init must create the lists before
' ChargerValeurs fills them. SauvegarderValeurs writes through the repository, then realigns the
' source list with the edited one. ModificationApportee detects unsaved edits.
Imports System.Reflection
Imports LansaTro.CriteresValeursViewModel

Imports LansaTro.CritereEconomiqueProductionReferenceRepository
Imports LansaTro.CritereEconomiqueProductionRepository


Public Class CriteresValeursEconomiqueViewModel
    Inherits CriteresValeursViewModel

    ''' <summary>
    ''' Editable copies, index-aligned with _valeursSource; the loops below rely on equal count and
    ''' order.
    ''' </summary>
    Private _valeursEnCours As List(Of CritereEconomiqueProductionReference)

    Private _valeursSource As List(Of CritereEconomiqueProductionReference)

    Public Overrides Property ValeursEnCours As IList
        Get
            Return _valeursEnCours
        End Get
        Set(value As IList)
            ' Implicit conversion from IList; an IList that is not this List type fails at
            ' runtime.
            _valeursEnCours = value
        End Set
    End Property

    Public Overrides Property ValeursSource As IList
        Get
            Return _valeursSource
        End Get
        Set(value As IList)
            _valeursSource = value
        End Set
    End Property

    Public Overrides Sub Init()

        _valeursEnCours = New List(Of CritereEconomiqueProductionReference)
        _valeursSource = New List(Of CritereEconomiqueProductionReference)

    End Sub

    Public Overrides Sub SauvegarderValeurs(listeValeurs As IList)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' After the repository save, each source entry takes the values of the edited entry at the
        ' same index, so ModificationApportee returns False until the next edit.
        CritereEconomiqueProductionReferenceRepository.SauvegarderValeurs(listeValeurs, NiveauEnCours.Code_niveau, ProductionEnCours.Code_production, RaceEnCours.Code_race)
        For i As Integer = 0 To ValeursEnCours.Count - 1
            ValeursSource(i).CopyFrom(ValeursEnCours(i))
        Next
    End Sub

    Public Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Returns True at the first index whose pair differs.
        For i As Integer = 0 To ValeursEnCours.Count - 1
            If Not ValeursEnCours(i).EstEgal(ValeursSource(i)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Function ChargerValeurs() As IList
        ' ChargerValeurs appends without clearing, so a second call without Init lists each
        ' criterion twice.
        Dim listeCriteresEconomiques As List(Of CritereEconomique) = ChargerListeCriteresEconomiquesByProduction(ProductionEnCours.Code_production, False)

        Dim listeValeurs As List(Of CritereEconomiqueProductionReference) = ChargerListeCriteresReferenceByProduction(ProductionEnCours.Code_production, NiveauEnCours.Code_niveau, RaceEnCours.Code_race)
        For Each critere As CritereEconomique In listeCriteresEconomiques
            Dim codeCritere As Integer = critere.Code_critere_economique
            Dim valeurEnCours = listeValeurs.Where(Function(val) val.Code_critere_economique = codeCritere).Select(Function(val) val).FirstOrDefault
            Dim valeur As CritereEconomiqueProductionReference
            ' With criteria 5 and 8 on the production and a stored value only for 5, the source
            ' list gets the stored entry for 5 and a new entry for 8, filled with the current
            ' level, production and race codes.
            If IsNothing(valeurEnCours) Then
                valeur = New CritereEconomiqueProductionReference
                valeur.Code_critere_economique = codeCritere
                valeur.CritereX = CritereViewModel.GetElementByCode(codeCritere, Declarations.TypeCritere.CritereEconomique)
                valeur.Code_niveau = NiveauEnCours.Code_niveau
                valeur.Code_production = ProductionEnCours.Code_production
                valeur.Code_race = RaceEnCours.Code_race
            Else
                valeur = valeurEnCours
            End If
            ValeursSource.Add(valeur)
        Next
        ' Editable list gets copies, so edits leave the source entries unchanged for comparison.
        For i As Integer = 0 To ValeursSource.Count - 1
            Dim newCritere As New CritereEconomiqueProductionReference
            newCritere.CopyFrom(ValeursSource(i))
            ValeursEnCours.Add(newCritere)
        Next
        Return ValeursEnCours
    End Function

End Class
