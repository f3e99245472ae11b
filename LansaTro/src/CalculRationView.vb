''' <summary>
''' View class pour la gestion des boutons dans l'application
''' </summary>
Public Class CalculRationView
    Inherits ButtonsView

    ''' <summary>
    ''' Set by the three-argument MiseAJourAffichageBoutonAction on every call and read by the
    ''' private AfficherEtape helpers and by AfficherEtape9, which dereference it, so that overload
    ''' must run first with a ration that is not Nothing.
    ''' </summary>
    Private rationEnCours As Ration

    ' Tooltip
    Public Overrides Property AjouterToolTip As String = TraitementChaines.Traduire("Ajouter un produit", False, False, "")
    ''' <summary>
    ''' Each tooltip is translated once through TraitementChaines.Traduire when the instance is
    ''' created, so a later language change does not update it.
    ''' </summary>
    Public Property TooltipRation As String = TraitementChaines.Traduire("Ration alternative", False, False, "")
    Public Property TooltipGraphes As String = TraitementChaines.Traduire("Modèles", False, False, "")
    Public Property TooltipSuivant As String = TraitementChaines.Traduire("Suivant", False, False, "")

    ''' <summary>
    ''' Mettre à jour l'affichage des boutons dans l'IHM
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        ' With no step or ration to go on, every action button is simply left hidden.
        Me.CacherTousLesBoutonsAction()
    End Sub

    ''' <summary>
    ''' noEtape is a Single so that the half-steps 4.5, 5.5 and 8.5 can be separate cases; a value
    ''' with no case, such as 3.5 or 10, shows no button, and the archive check still runs
    ''' afterwards, so newRation must not be Nothing.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction(ByVal noEtape As Single, ByVal newRation As Ration, ByVal compositionAffiche As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Stored before the dispatch because the step helpers read the field rather than a
        ' parameter.
        Me.rationEnCours = newRation

        ' Everything is hidden first so that each helper only switches on the buttons it needs;
        ' without this, buttons from the previous step would stay visible.
        Me.CacherTousLesBoutonsAction()
        Select Case noEtape
            Case 1
                Me.AfficherEtape1()
            Case 2
                Me.AfficherEtape2()
            Case 3
                ' Step 3 reuses the step 1 layout.
                Me.AfficherEtape1()
            Case 4
                Me.AfficherEtape4()
            Case 4.5
                Me.AfficherEtape45()
            Case 5
                Me.AfficherEtape5()
            Case 5.5
                Me.AfficherEtape55()
            Case 6
                Me.AfficherEtape6()
            Case 7, 8
                Me.AfficherEtape7_8()
            Case 8.5
                Me.AfficherEtapeComplementation(compositionAffiche)
            Case 9
                ' AfficherEtape9 takes the model from the ration stored just above.
                Me.AfficherEtape9(rationEnCours.ModeleX)
        End Select

        ' Runs after the step helper so that it overrides any Enregistrer or BasculePMS button the
        ' helper made visible; an archived ration can never show them.
        If rationEnCours.Archive Then
            ' Ration en archivage : on n'affiche pas les boutons sauvegarder, basculer vers PMS
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Collapsed
            Me.AfficheBtnBasculePMS = System.Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' In Icownic mode the forward action is Valider instead of Suivant, and Fermer is always
    ''' added; AfficherEtape2 applies the same rule.
    ''' </summary>
    Private Sub AfficherEtape1()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnValider = System.Windows.Visibility.Visible
        Else
            Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
        End If
        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    Private Sub AfficherEtape2()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnValider = System.Windows.Visibility.Visible
        Else
            Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
        End If
        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Example: not Icownic, not an alternative-ration screen and not a rationing-plan screen gives
    ''' AjouterProduit, Precedent, Valider and Fermer; Icownic with an alternative-ration screen
    ''' gives ImprimerEtape4, Comparaison and Fermer.
    ''' </summary>
    Private Sub AfficherEtape4()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnImprimerEtape4 = System.Windows.Visibility.Visible

            If rationEnCours.EcranRationAlternative Then
                Me.AfficheBtnComparaison = System.Windows.Visibility.Visible
            End If
        Else
            'classique lait

            If Not rationEnCours.EcranRationAlternative Then
                Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                If Not rationEnCours.EcranPlanRationnement Then
                    Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
                End If
            Else
                Me.AfficheBtnComparaison = System.Windows.Visibility.Visible
            End If
            Me.AfficheBtnValider = System.Windows.Visibility.Visible
        End If

        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Step 4.5 in Icownic mode only saves and prints; the classic mode also allows adding,
    ''' modifying, moving on and, outside a rationing plan, extraction, saving and plan or summary
    ''' buttons.
    ''' </summary>
    Private Sub AfficherEtape45()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
            Me.AfficheBtnImprimer = System.Windows.Visibility.Visible
            Me.AfficheBtnImprimerEtape4 = System.Windows.Visibility.Visible
        Else
            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
            Me.AfficheBtnSuivant = System.Windows.Visibility.Visible

            If Not rationEnCours.EcranPlanRationnement Then
                Me.AfficheBtnExtractionMelange = System.Windows.Visibility.Visible
                Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible

                ' Plain And evaluates both sides, so RationBiPhase is read even when Code_atelier
                ' is not 3; with workshop 3 and a bi-phase ration the plan button wins and the
                ' summary branch is not tried.
                If rationEnCours.ProductionX.Code_atelier = 3 And rationEnCours.RationBiPhase Then
                    Me.AfficheBtnPlanRationnement = System.Windows.Visibility.Visible
                ElseIf rationEnCours.ProductionX.Code_atelier = 3 AndAlso DEVELOPPEUR Then
                    ' Example: with PUBLICATION_CDC_NOV_2018 set, production 20 shows nothing and
                    ' any other production matches neither branch, so the summary button appears
                    ' only when the flag is off.
                    If PUBLICATION_CDC_NOV_2018 AndAlso rationEnCours.Code_production = 20 Then
                        ' Pas d'impression, ces écrans ont complétement changé
                    ElseIf Not PUBLICATION_CDC_NOV_2018 Then
                        ' Modification du plan de rationnement
                        Me.AfficheBtnBilanRationnement = System.Windows.Visibility.Visible
                    End If
                End If
            End If

            ' Ration alternative pas possible en bi-phasage
            If Not rationEnCours.RationBiPhase Then
                ' Shown whenever the ration is not bi-phase, whether or not a rationing plan is
                ' displayed.
                Me.AfficheBtnRationAlternative = System.Windows.Visibility.Visible
            End If
            Me.AfficheBtnImprimerEtape4 = System.Windows.Visibility.Visible

            If DEVELOPPEUR Then
                Me.AfficheBtnExcel = System.Windows.Visibility.Visible
            End If
        End If

        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Step 5 offers Precedent and Valider, where step 5.5 offers Modifier and Suivant; both offer
    ''' saving only outside a rationing plan.
    ''' </summary>
    Private Sub AfficherEtape5()
        If Not rationEnCours.EcranPlanRationnement Then
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
        End If
        Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
        Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
        Me.AfficheBtnValider = System.Windows.Visibility.Visible
        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    Private Sub AfficherEtape55()
        If Not rationEnCours.EcranPlanRationnement Then
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
        End If
        Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
        Me.AfficheBtnModifier = System.Windows.Visibility.Visible
        Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    Private Sub AfficherEtape6()
        If Not rationEnCours.EcranPlanRationnement Then
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
            ' Same summary-button rule as in step 4.5 for workshop 3 in developer mode, without
            ' the bi-phase plan button.
            If rationEnCours.ProductionX.Code_atelier = 3 AndAlso DEVELOPPEUR Then
                If PUBLICATION_CDC_NOV_2018 AndAlso rationEnCours.Code_production = 20 Then
                    ' Pas d'impression, ces écrans ont complétement changé
                ElseIf Not PUBLICATION_CDC_NOV_2018 Then
                    ' Modification du plan de rationnement
                    Me.AfficheBtnBilanRationnement = System.Windows.Visibility.Visible
                End If
            End If
        End If
        Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
        Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
        Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' In Icownic mode, navigation is shown only while both entries 11 and 13 are to be entered;
    ''' otherwise only ImprimerEtape4 and Fermer appear.
    ''' </summary>
    Private Sub AfficherEtape7_8()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' Remonter le bouton imprimer
            Me.AfficheBtnImprimerEtape4 = System.Windows.Visibility.Visible

            ' On gère ici la saisie de C1 et de C3 pour la Vache Laitière
            Dim stopSuivant As Boolean = False
            ' Counts steps coded 11 or 13 in the calculation list; example: a list holding 11, 12
            ' and 13 gives 2, so navigation is managed, and a list holding only 11 gives 1, so no
            ' Suivant or Precedent appears.
            Dim nbEtapesC1C3 As Integer = 0
            For Each etape As EtapeCalcul In rationEnCours.ListeEtapesCalcul
                If etape.Code_etape_calcul = 11 Or etape.Code_etape_calcul = 13 Then
                    nbEtapesC1C3 += 1
                End If
            Next

            ' Seulement si on a C1 et C3 à saisir
            If nbEtapesC1C3 = 2 Then

                ' Si on est sur l'étape C1, et qu'on a saisi C1, alors on autorise à
                ' rester sur l'étape C1
                ' Si on a saisi une ligne dans C1, on peut aller sur C3
                ' Si on saisit une ligne dans C3 (qu'il y en ait une ou pas), on peut
                ' aller sur C4 (donc pas besoin de bouton suivant)
                ' Si on est sur C3, le bouton précédent apparait toujours

                If rationEnCours.EtapeEnCours.Code_etape_calcul = 11 Then
                    ' Si on a saisi un CI, alors on a un bouton suivant
                    If rationEnCours.CIViewModel.ListeProduitsCI.Count > 0 Then
                        ' Example: on step 11 with one product already entered in the CI list,
                        ' Suivant appears; with an empty list the user stays on step 11.
                        Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
                    End If
                Else
                    ' Any current step other than 11, such as 13, gets Precedent.
                    Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
                End If


            End If

        Else
            ' Classique
            Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
            ' The classic mode shows the same fixed set for steps 7 and 8.
            Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
            Me.AfficheBtnImprimerEtape4 = System.Windows.Visibility.Visible
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
        End If
        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' In Icownic mode only Fermer and the print rule apply; the navigation, save and add buttons
    ''' are for the classic mode.
    ''' </summary>
    Private Sub AfficherEtapeComplementation(compositionAffiche As Boolean)
        If GestionInterfaces.ApplicationJalveLio.Icownic Then

        Else
            Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
            Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
        End If

        Me.AfficheBtnFermer = System.Windows.Visibility.Visible


        ' The print button for step 4 depends on whether the composition is displayed; when it is
        ' not, the general print button is set to Collapsed.
        If compositionAffiche Then
            Me.AfficheBtnImprimerEtape4 = System.Windows.Visibility.Visible
        Else
            Me.AfficheBtnImprimer = System.Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Hides all buttons itself so it can be called directly as well as from the dispatch; the
    ''' classic branch reads rationEnCours, which must already be set.
    ''' </summary>
    Public Overrides Sub AfficherEtape9(ByVal modele As Modele)
        Me.CacherTousLesBoutonsAction()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnSuivant = System.Windows.Visibility.Collapsed
        Else
            Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
            If Not rationEnCours.EcranPlanRationnement Then
                Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
            End If
            ' Hidden, unlike Collapsed, keeps the button's place in the WPF layout while making it
            ' invisible.
            Me.AfficheBtnSuivant = System.Windows.Visibility.Hidden

        End If
        Me.AfficheBtnModeleImpression = System.Windows.Visibility.Visible

        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
        ' Printing needs a selected model; with Nothing only the model-printing button is offered.
        If Not IsNothing(modele) Then
            Me.AfficheBtnImprimer = System.Windows.Visibility.Visible
        End If

        If GestionInterfaces.ApplicationJalveLio.Icownic Then

        End If
    End Sub
End Class
