' Builds, compares and saves the table of production criterion reference values for the current
' level, production, race, phase and optional ration type. ChargerValeurs loads the criteria and
' all stored reference rows in two repository calls and pairs them in memory by criterion code. It
' fills ValeursSource with one entry per criterion, then copies each entry into ValeursEnCours.
' ModificationApportee and SauvegarderValeurs work on the two lists position by position. A
' missing ration type is sent to the repositories as code 0.
Imports LansaTro.Declarations
Imports System.Reflection
Public Class CriteresValeursProductionViewModel
    Inherits CriteresValeursViewModel

    Private _valeursEnCours As List(Of CritereProductionReference)
    Private _valeursSource As List(Of CritereProductionReference)

    Sub New()

    End Sub

    Public Overrides Property ValeursEnCours As System.Collections.IList
        Get
            Return _valeursEnCours
        End Get
        Set(value As System.Collections.IList)
            _valeursEnCours = value
        End Set
    End Property

    Public Overrides Property ValeursSource As System.Collections.IList
        Get
            Return _valeursSource
        End Get
        Set(value As System.Collections.IList)
            _valeursSource = value
        End Set
    End Property


    Public Overrides Sub Init()
        _valeursEnCours = New List(Of CritereProductionReference)
        _valeursSource = New List(Of CritereProductionReference)
    End Sub

    Public Overrides Sub SauvegarderValeurs(listeValeurs As IList)

        Dim listeCriteresReference As New List(Of CritereProductionReference)
        ' Assigning Nothing to an Integer yields 0, so codeTypeRation stays 0 when no ration type
        ' is selected.
        Dim codeTypeRation As Integer = Nothing

        If False = IsNothing(Me.TypeRationEnCours) Then
            codeTypeRation = Me.TypeRationEnCours.Code_type_ration
        End If
        ' PhaseEnCours is dereferenced here, so a phase must be selected before saving, unlike the
        ' ration type.
        CritereProductionReferenceRepository.SauvegarderValeurs(listeValeurs, Me.NiveauEnCours.Code_niveau, Me.ProductionEnCours.Code_production, Me.RaceEnCours.Code_race, codeTypeRation, Me.PhaseEnCours.Code_phase)

        ' Copies the saved values back into the baseline so ModificationApportee reports no change
        ' afterwards; this relies on both lists being index-aligned.
        For i = 0 To Me.ValeursEnCours.Count - 1
            Me.ValeursSource(i).CopyFrom(Me.ValeursEnCours(i))
        Next

    End Sub

    Public Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The first differing position returns True; empty lists return False.
        For i = 0 To Me.ValeursEnCours.Count - 1
            If Not Me.ValeursEnCours(i).EstEgal(Me.ValeursSource(i)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Function ChargerValeurs() As IList

        Dim valeur As CritereProductionReference
        Dim res As IList
        'Tout d'abord, j'ai besoin de charger la liste des critères
        'Une fois que j'ai les critères, je vais charger leurs éventuels modalités

        Dim listeCriteres As New List(Of Critere)
        Dim codeTypeRation As Integer = Nothing
        If False = IsNothing(Me.TypeRationEnCours) Then
            codeTypeRation = Me.TypeRationEnCours.Code_type_ration
        End If
        listeCriteres = CritereProductionRepository.ChargerListeCriteresByProductionTypeRation(Me.ProductionEnCours.Code_production, codeTypeRation, False)

        ' Reads all reference rows for the selection at once; each criterion is then matched in
        ' memory rather than by one query per criterion.
        Dim listeCriteresReference = CritereProductionReferenceRepository.ChargerListeCriteresReferenceByProduction(Me.ProductionEnCours.Code_production, codeTypeRation, Me.NiveauEnCours.Code_niveau, Me.RaceEnCours.Code_race, Me.PhaseEnCours.Code_phase)

        For Each cri As Critere In listeCriteres


            ' If several rows share a criterion code, only the first is used.
            Dim liste As CritereProductionReference = (From val In listeCriteresReference
                                                       Where val.Code_critere = cri.Code_critere
                                                       Select val).FirstOrDefault
            If False = IsNothing(liste) Then
                ' EstTypeRation and PasTypeRation are kept as opposites, and only criterion 19
                ' shows the ration type choice.
                liste.EstTypeRation = False
                liste.PasTypeRation = True

                Select Case cri.Code_critere
                    ' Stored ration type codes start at 1 and combo positions start at 0, so
                    ' Valeur_ref 2 gives IndexTypeRation 1.
                    Case 19
                        liste.EstTypeRation = True
                        liste.PasTypeRation = False
                        'Dans la table de base les types vont de 1 à 3 on décrémente pour l'affichage dans les combos qui sont de 0 à 2
                        liste.IndexTypeRation = liste.Valeur_ref - 1

                End Select

                valeur = liste

            Else
                valeur = New CritereProductionReference()
                valeur.Code_critere = cri.Code_critere
                valeur.EstTypeRation = False
                valeur.PasTypeRation = True
                Select Case cri.Code_critere
                    Case 19
                        valeur.EstTypeRation = True
                        valeur.PasTypeRation = False
                        ' A new criterion 19 entry defaults to the first ration type: Valeur_ref
                        ' 1, which is combo position 0.
                        valeur.Valeur_ref = 1
                        'Dans la table de base les types vont de 1 à 3 on décrémente pour l'affichage dans les combos qui sont de 0 à 2
                        valeur.IndexTypeRation = valeur.Valeur_ref - 1
                End Select
                valeur.Code_niveau = NiveauEnCours.Code_niveau
                valeur.Code_production = ProductionEnCours.Code_production
                valeur.Code_race = RaceEnCours.Code_race
                ' Code_type_ration stays 0 unless a ration type is selected, which matches the
                ' code passed to the repositories.
                valeur.Code_type_ration = 0
                If (False = IsNothing(Me.TypeRationEnCours)) Then
                    valeur.Code_type_ration = Me.TypeRationEnCours.Code_type_ration
                End If

            End If
            ' Both stored and new entries point CritereX at the loaded criterion.
            valeur.CritereX = cri
            Me.ValeursSource.Add(valeur)

        Next
        ' Independent copies go to ValeursEnCours, so on-screen edits can be compared against the
        ' untouched baseline.
        For i = 0 To Me.ValeursSource.Count - 1
            Dim val As New CritereProductionReference()
            val.CopyFrom(Me.ValeursSource(i))
            Me.ValeursEnCours.Add(val)
        Next
        res = Me.ValeursEnCours
        Return res


    End Function
End Class
