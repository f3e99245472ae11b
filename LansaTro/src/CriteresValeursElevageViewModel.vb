' Builds the editable table of breeding criterion reference values for the current level,
' production and race, then tracks and saves edits to it. ChargerValeurs fills ValeursSource with
' one entry per criterion, either reusing a stored row or creating a blank one, and sets which
' input control each entry shows. It then puts an independent copy of each entry into
' ValeursEnCours. ModificationApportee compares the two lists position by position, and
' SauvegarderValeurs writes the edited list and copies it back into ValeursSource so the two match
' again. Init must run before loading, and both lists must start empty so that positions line up.
Imports LansaTro.Declarations
Imports System.Reflection
Public Class CriteresValeursElevageViewModel
    Inherits CriteresValeursViewModel

    ''' <summary>
    ''' Working copies shown for editing; ChargerValeurs builds this list so that entry i is a copy
    ''' of entry i in _valeursSource.
    ''' </summary>
    Private _valeursEnCours As List(Of CritereElevageProductionReference)
    ''' <summary>
    ''' Baseline values as loaded or last saved, used by ModificationApportee to detect edits.
    ''' </summary>
    Private _valeursSource As List(Of CritereElevageProductionReference)

    Sub New()

    End Sub

    Public Overrides Property ValeursEnCours As System.Collections.IList
        Get
            Return _valeursEnCours
        End Get
        Set(value As System.Collections.IList)
            ' The assigned list must really be a List(Of CritereElevageProductionReference); any
            ' other IList fails the conversion at run time.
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


    ''' <summary>
    ''' Creates both lists empty. This is needed before ChargerValeurs, which only appends, and
    ''' before NettoyerValeurs.
    ''' </summary>
    Public Overrides Sub Init()
        _valeursEnCours = New List(Of CritereElevageProductionReference)
        _valeursSource = New List(Of CritereElevageProductionReference)
    End Sub

    Public Overrides Sub SauvegarderValeurs(listeValeurs As IList)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Persists the edited entries under the current level, production and race codes, so all
        ' three selections must be set.
        CritereElevageProductionReferenceRepository.SauvegarderValeurs(listeValeurs, Me.NiveauEnCours.Code_niveau, Me.ProductionEnCours.Code_production, Me.RaceEnCours.Code_race)

        ' Each baseline entry takes the saved values in place, so ModificationApportee returns
        ' False until the next edit. This relies on ValeursSource holding at least as many
        ' entries, in the same order.
        For i = 0 To Me.ValeursEnCours.Count - 1
            Me.ValeursSource(i).CopyFrom(Me.ValeursEnCours(i))
        Next

    End Sub

    Public Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Compares entries by position and stops at the first difference; two empty lists give
        ' False.
        For i = 0 To Me.ValeursEnCours.Count - 1
            If Not Me.ValeursEnCours(i).EstEgal(Me.ValeursSource(i)) Then
                Return True
            End If
        Next
        Return False

    End Function

    Public Overrides Function ChargerValeurs() As IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim res As IList
        Dim valeur As CritereElevageProductionReference
        'Tout d'abord, j'ai besoin de charger la liste des critères
        'Une fois que j'ai les critères, je vais charger leurs éventuels modalités
        Dim listeCriteres As List(Of CritereElevage) = CritereElevageProductionRepository.ChargerListeCriteresElevageByProduction(Me.ProductionEnCours.Code_production, False)

        ' Each criterion of the production yields exactly one entry in ValeursSource, in the
        ' repository's order, whether or not a stored value exists.
        For Each cri As CritereElevage In listeCriteres
            cri.CodeProduction = Me.ProductionEnCours.Code_production
            ' Looks up stored reference rows for this exact level, production, race and criterion;
            ' only the first row found is used below.
            Dim liste As List(Of CritereElevageProductionReference) = (From val In Db.CritereElevageProductionReference
                                                        Where val.Code_niveau = Me.NiveauEnCours.Code_niveau And val.Code_production = Me.ProductionEnCours.Code_production And val.Code_race = Me.RaceEnCours.Code_race And val.Code_critere_elevage = cri.Code_critere_elevage
                                                        Select val).ToList

            ' The display flags are reset first, so exactly one of combo, text box or check box
            ' ends up set by the Select Case.
            If liste.Count > 0 Then
                liste(0).EstComboBox = False
                liste(0).EstTextBox = False
                liste(0).EstCheckBox = False
                liste(0).IsEnabled = True

                ' Picks the input control from the criterion code. For the four combo criteria,
                ' stored codes start at 1 while combo positions start at 0: Valeur_ref 3 gives
                ' IndexComboBox 2, and a missing value selects position 0.
                Select Case liste(0).Code_critere_elevage
                    Case CritereElevage.GetCriteresElevageIdByTypeCribleTourteauQualitativeLisier, CritereElevage.GetCriteresElevageIdByTypeMaterielComplementation, CritereElevage.GetCriteresElevageIdByTypeMateriauAbreuvoirs, CritereElevage.GetCriteresElevageIdByTypeModeAccessEau

                        liste(0).EstComboBox = True
                        If True = IsNothing(liste(0).Valeur_ref) Then
                            liste(0).IndexComboBox = 0
                        Else
                            'Dans la table de base les types vont de 1 à 3 on décrémente pour l'affichage dans les combos qui sont de 0 à 2
                            liste(0).IndexComboBox = liste(0).Valeur_ref - 1
                        End If
                    Case CritereElevage.GetCriteresElevageIdByTypeEtatGeneralTroupe
                        ' With PUBLICATION_CDC_NOV_2018 on, this criterion is a combo whose stored
                        ' code already starts at 0, so Valeur_ref 2 gives index 2; otherwise it is
                        ' shown as a check box.
                        If Declarations.PUBLICATION_CDC_NOV_2018 Then
                            liste(0).EstComboBox = True
                            If True = IsNothing(liste(0).Valeur_ref) Then
                                liste(0).IndexComboBox = 0
                            Else
                                'Dans la table de base les types vont de 0 à 2 on n'a rien à décrémenter
                                liste(0).IndexComboBox = liste(0).Valeur_ref
                            End If
                        Else
                            liste(0).EstCheckBox = True
                        End If
                    Case CritereElevage.GetCriteresElevageIdByTypeConfiguration, CritereElevage.GetCriteresElevageIdByTypePatteUtilise

                        liste(0).EstTextBox = True
                        ' Configuration and PatteUtilise rows are read-only unless DEVELOPPEUR is
                        ' set.
                        If DEVELOPPEUR = False Then
                            liste(0).IsEnabled = False
                        End If
                    Case Else
                        liste(0).EstTextBox = True

                End Select
            End If

            ' With no stored row, builds a blank entry keyed to the current selections, with
            ' CritereX looked up through CritereViewModel.GetElementByCode.
            If liste.Count = 0 Then
                valeur = New CritereElevageProductionReference
                valeur.Code_critere_elevage = cri.Code_critere_elevage
                valeur.CritereX = CritereViewModel.GetElementByCode(cri.Code_critere_elevage, TypeCritere.CritereElevage)
                valeur.CritereX.CodeProduction = Me.ProductionEnCours.Code_production
                valeur.EstComboBox = False
                valeur.EstTextBox = False
                valeur.EstCheckBox = False
                valeur.IsEnabled = True
                Select Case cri.Code_critere_elevage
                    Case CritereElevage.GetCriteresElevageIdByTypeCribleTourteauQualitativeLisier, CritereElevage.GetCriteresElevageIdByTypeMaterielComplementation, CritereElevage.GetCriteresElevageIdByTypeMateriauAbreuvoirs, CritereElevage.GetCriteresElevageIdByTypeModeAccessEau
                        valeur.EstComboBox = True
                        If True = IsNothing(valeur.Valeur_ref) Then
                            valeur.IndexComboBox = 0
                        Else
                            'Dans la table de base les types vont de 1 à 3 on décrémente pour l'affichage dans les combos qui sont de 0 à 2
                            valeur.IndexComboBox = valeur.Valeur_ref - 1
                        End If
                    ' Unlike a stored row, a new PatteUtilise entry is disabled whatever
                    ' DEVELOPPEUR is. A new Configuration entry falls to Case Else and stays
                    ' editable.
                    Case CritereElevage.GetCriteresElevageIdByTypePatteUtilise
                        valeur.EstTextBox = True
                        valeur.IsEnabled = False
                    Case CritereElevage.GetCriteresElevageIdByTypeEtatGeneralTroupe
                        If Declarations.PUBLICATION_CDC_NOV_2018 Then
                            valeur.EstComboBox = True
                            If True = IsNothing(valeur.Valeur_ref) Then
                                valeur.IndexComboBox = 0
                            Else
                                'Dans la table de base les types vont de 0 à 2 on n'a rien à décrémenter
                                valeur.IndexComboBox = valeur.Valeur_ref
                            End If
                        Else
                            valeur.EstCheckBox = True
                        End If
                    Case Else
                        valeur.EstTextBox = True
                End Select

                valeur.Code_niveau = NiveauEnCours.Code_niveau
                valeur.Code_production = ProductionEnCours.Code_production
                valeur.Code_race = RaceEnCours.Code_race
            Else
                valeur = liste(0)
            End If
            Me.ValeursSource.Add(valeur)


        Next
        ' ValeursEnCours gets a separate copy of each baseline entry, so edits on screen leave
        ' ValeursSource untouched until SauvegarderValeurs.
        For i = 0 To Me.ValeursSource.Count - 1
            Dim val As New CritereElevageProductionReference
            val.CopyFrom(Me.ValeursSource(i))
            Me.ValeursEnCours.Add(val)
        Next

        ' Returns the ValeursEnCours list itself, not a copy, so changes made through the result
        ' are the ones ModificationApportee and SauvegarderValeurs see.
        res = Me.ValeursEnCours
        Return res

    End Function
End Class
