''' ---------------------------------------------------------------------------------------------
''' Summary: Classe de gestion des boutons pour le controle saisie calcul
''' ---------------------------------------------------------------------------------------------
Public Class EleveurButtonsView
    Inherits ButtonsView

    ' Tooltip
    Public Property Tooltip As String = TraitementChaines.Traduire("Charger calcul", False, False, "")
    ''' <summary>
    ''' Translated once, when the instance is built.
    ''' </summary>
    Public Property TooltipCopier As String = TraitementChaines.Traduire("Copier valeur de référence", False, False, "")
    ''' <summary>
    ''' Tooltip of the graph button, translated with the same arguments as the other tooltips.
    ''' </summary>
    Public Property TooltipGraphes As String = TraitementChaines.Traduire("Afficher les graphes", False, False, "")


    ''' <summary>
    ''' The bar is rebuilt from scratch on every call, and selectedIndex -1 means no selected
    ''' row. ActionUtilisateur picks the branch, and ecran is consulted only in AJOUT and
    ''' MODIFICATION. ecranEleveur then selects the tab.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction(ecran As Declarations.EtatEcran,
                                                        selectedIndex As Integer, ActionUtilisateur As Declarations.EtatEcran,
                                                        ByVal ecranEleveur As EcranEleveur, ByVal itemSource As System.Collections.IList,
                                                        transfertBase As Boolean, afficheGraphes As Boolean,
                                                        eleveurCommun As Boolean)
        ' Every call starts from a bar with all action buttons hidden, so each branch below only
        ' switches buttons on and anything it does not name stays hidden. The only explicit
        ' Collapsed assignment is the one for Copy.
        Me.CacherTousLesBoutonsAction()
        ' Icownic allows deleting from the list but not adding or editing. Close is always
        ' shown.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' In Icownic, Close is set before any branch is chosen, so it is shown in every case.
            Me.AfficheBtnFermer = System.Windows.Visibility.Visible
            Select Case ActionUtilisateur
                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    ' In the Icownic list, Delete appears only when a row is selected. Add, Modify
                    ' and Print never appear there.
                    If selectedIndex <> -1 Then
                        Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                    End If
                ' A record in consultation shows Close only, in both variants.
                Case Declarations.EtatEcran.CONSULTATION_FICHE
                ' Adding and editing share this branch. The inner tests on ActionUtilisateur then
                ' tell them apart.
                Case Declarations.EtatEcran.AJOUT, Declarations.EtatEcran.MODIFICATION
                    Select Case ecran
                        Case Declarations.EtatEcran.ECRAN_EXPLOITATION
                            ' A shared breeder (eleveurCommun) shows only Close here.
                            If Not eleveurCommun Then
                                ' ecranEleveur distinguishes the farmer sheet from the production
                                ' sheet. Any other tab of this screen adds nothing to Close.
                                Select Case ecranEleveur
                                    Case EcranEleveur.EcranFicheEleveur
                                        ' Validate appears on the farmer sheet both while adding
                                        ' and while editing.
                                        Me.AfficheBtnValider = System.Windows.Visibility.Visible
                                        ' Modify and Delete appear only in MODIFICATION, never
                                        ' while adding.
                                        If ActionUtilisateur <> Declarations.EtatEcran.AJOUT Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                        End If
                                    Case EcranEleveur.EcranFicheProduction
                                        Me.AfficheBtnValider = System.Windows.Visibility.Visible
                                        ' A production record can be modified but not deleted
                                        ' from this screen.
                                        If ActionUtilisateur <> Declarations.EtatEcran.AJOUT Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                        End If
                                End Select
                            End If
                        ' Unlike the exploitation screen, the unit tabs ignore eleveurCommun, so a
                        ' shared breeder still gets the unit buttons.
                        Case Declarations.EtatEcran.ECRAN_ATELIER
                            Select Case ecranEleveur
                                Case EcranEleveur.EcranAtelierCriteres
                                    ' Copying reference values stays hidden while
                                    ' transfertBase is set.
                                    If Not transfertBase Then
                                        ' Example: Icownic, MODIFICATION on ECRAN_ATELIER,
                                        ' criteria tab, transfertBase False: Close and Copy are
                                        ' shown.
                                        Me.AfficheBtnCopie = System.Windows.Visibility.Visible
                                    Else
                                        Me.AfficheBtnCopie = System.Windows.Visibility.Collapsed
                                    End If
                                ' On the calculation tab, Add is always offered. Modify and Delete
                                ' depend on the selection alone, without the itemSource test that
                                ' the next tabs use.
                                Case EcranEleveur.EcranAtelierCalcul
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    If selectedIndex <> -1 Then
                                        Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                        Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                    End If
                                Case EcranEleveur.EcranAtelierITK
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    ' Close is set again here although it is already visible from
                                    ' the top of the Icownic branch, so the result is the same.
                                    Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                                    ' Modify and Delete need both a non-null itemSource and a
                                    ' selected row. With a Nothing list they stay hidden even
                                    ' with a selection.
                                    If Not IsNothing(itemSource) Then
                                        If selectedIndex <> -1 Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                        End If
                                    End If
                                ' The Epuisette tab follows the same Add, Close, Modify and Delete
                                ' rules as ITK, plus the print-model button.
                                Case EcranEleveur.EcranAtelierEpuisette
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                                    If Not IsNothing(itemSource) Then
                                        If selectedIndex <> -1 Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                        End If
                                    End If
                                    ' The model-print button depends on afficheGraphes, and
                                    ' only on this tab.
                                    If afficheGraphes Then
                                        Me.AfficheBtnModeleImpression = System.Windows.Visibility.Visible
                                    End If
                                ' The Evremex tab follows exactly the ITK rules.
                                Case EcranEleveur.EcranAtelierEvremex
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                                    If Not IsNothing(itemSource) Then
                                        If selectedIndex <> -1 Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                        End If
                                    End If
                            End Select

                    End Select
            End Select
        Else
            ' INTERFACE CLASSIQUE
            Me.AfficheBtnFermer = System.Windows.Visibility.Visible
            ' Classic list: Add and print always, Modify and Delete only when a row is
            ' selected.
            Select Case ActionUtilisateur
                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                    If selectedIndex <> -1 Then
                        Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                        Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                    End If
                    ' In the classic list, Print appears whether or not a row is selected.
                    Me.AfficheBtnImprimer = System.Windows.Visibility.Visible
                ' Consulting a record shows Close only, in the classic variant as in Icownic.
                Case Declarations.EtatEcran.CONSULTATION_FICHE
                Case Declarations.EtatEcran.AJOUT, Declarations.EtatEcran.MODIFICATION
                    ' In the classic variant the AJOUT and MODIFICATION branch reaches four
                    ' screens, where Icownic handles two.
                    Select Case ecran
                        Case Declarations.EtatEcran.ECRAN_EXPLOITATION
                            Select Case ecranEleveur
                                ' Classic breeder record in edit mode gets Delete only. Other
                                ' exploitation tabs add nothing to Close.
                                Case EcranEleveur.EcranFicheEleveur
                                    Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                Case Else
                            End Select
                        ' The unit tabs repeat the Icownic rules exactly, so a change to these
                        ' tabs in one variant must also be made in the other for the two to stay
                        ' alike.
                        Case Declarations.EtatEcran.ECRAN_ATELIER
                            Select Case ecranEleveur
                                Case EcranEleveur.EcranAtelierCriteres
                                    ' Example: classic, AJOUT on ECRAN_ATELIER, criteria tab,
                                    ' transfertBase True: only Close is shown.
                                    If Not transfertBase Then
                                        Me.AfficheBtnCopie = System.Windows.Visibility.Visible
                                    Else
                                        Me.AfficheBtnCopie = System.Windows.Visibility.Collapsed
                                    End If
                                Case EcranEleveur.EcranAtelierCalcul
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    If selectedIndex <> -1 Then
                                        Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                        Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                    End If
                                ' Example: classic MODIFICATION, ITK tab, itemSource Nothing and
                                ' selectedIndex 2: Close and Add are shown, but Modify and Delete
                                ' are not.
                                Case EcranEleveur.EcranAtelierITK
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                                    If Not IsNothing(itemSource) Then
                                        If selectedIndex <> -1 Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                        End If
                                    End If
                                Case EcranEleveur.EcranAtelierEpuisette
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                                    If Not IsNothing(itemSource) Then
                                        If selectedIndex <> -1 Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                        End If
                                    End If
                                    ' afficheGraphes is read only on this tab and is ignored
                                    ' everywhere else.
                                    If afficheGraphes Then
                                        Me.AfficheBtnModeleImpression = System.Windows.Visibility.Visible
                                    End If
                                Case EcranEleveur.EcranAtelierEvremex
                                    Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                                    Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                                    If Not IsNothing(itemSource) Then
                                        If selectedIndex <> -1 Then
                                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                        End If
                                    End If
                            End Select
                        ' This screen is handled only by the classic variant. Icownic shows
                        ' Close only.
                        Case Declarations.EtatEcran.ECRAN_CALCUL
                            ' On the calculation screen, Add is always shown. Delete and Modify
                            ' need both a list and a selected row, as on the ITK tab.
                            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                            If Not IsNothing(itemSource) Then
                                If selectedIndex <> -1 Then
                                    Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                                    Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                End If
                            End If
                        ' Close only.
                        Case Declarations.EtatEcran.ECRAN_EVREMEX
                    End Select
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Without screen context, every button is hidden.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        ' Unlike the overload above, this also leaves Close hidden, since no branch turns it back
        ' on.
        Me.CacherTousLesBoutonsAction()
    End Sub


    ''' <summary>
    ''' The Icownic variant never shows Save, even when asked to.
    ''' </summary>
    Public Overrides Sub AfficherBtnEnregistrer()
        ' The variant flag is read at each call, so the result follows the current Icownic setting
        ' rather than the one at construction.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Collapsed
        Else
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Save is collapsed in both variants.
    ''' </summary>
    Public Overrides Sub CacherBtnEnregistrer()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Collapsed
        Else
            Me.AfficheBtnEnregistrer = System.Windows.Visibility.Collapsed
        End If
    End Sub


End Class
