' Lets the user pick an eleveur and then one of its ateliers, and builds both lists according to
' the EcranAtelier mode (ITK, Epuisette or Evremex). Init must be called after New, because the
' eleveur query branches on typePageAtelier. Picking an eleveur stores it in EleveurEnCoursITK,
' reloads the atelier combo and shows its grid. Picking an atelier stores it and shows Valider,
' which opens Param_Eleveur with this page and the mode. Fermer navigates to an empty page.
Imports System.Windows

Partial Public Class ITKEpuisette
    ''' <summary>
    ''' Replaced by the eleveur selected in the combo; its Code_eleveur filters every atelier query
    ''' below.
    ''' </summary>
    Public EleveurEnCoursITK As Eleveur
    ''' <summary>
    ''' Holds the selected atelier, or Nothing when the atelier combo has no selection.
    ''' </summary>
    Public AtelierEnCoursITK As Atelier
    ''' <summary>
    ''' Mode set by Init; it picks the queries in both loaders and is passed on to Param_Eleveur.
    ''' </summary>
    Public typePageAtelier As EcranAtelier

    ''' <summary>
    ''' Sets the mode before loading eleveurs, so the right query runs, and hides Valider and the
    ''' atelier grid until selections are made.
    ''' </summary>
    Sub Init(ByVal typeForme As EcranAtelier)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        typePageAtelier = typeForme

        ucBandeauButtons.btnHeracles.Visibility = Visibility.Collapsed
        MiseAJourAffichageBoutonAction()
        ChargerListeEleveurs()
    End Sub

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        TraduireForm(Me)
        ucBandeauButtons.InitValiderFermer()
        ' Keeps EleveurEnCoursITK non-null before any eleveur is selected.
        EleveurEnCoursITK = New Eleveur
    End Sub

#Region "Methodes privées"
    ''' <summary>Charger la liste des éleveurs</summary>
    Private Sub ChargerListeEleveurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeEleveurs As Object = Nothing

            ' Cleared first, so a failing query leaves an empty combo rather than the previous
            ' list; a mode matching no case also leaves it empty.
            cboEleveur.ItemsSource = Nothing
            Select Case typePageAtelier
                Case EcranAtelier.ITK
                    listeEleveurs = EleveurViewModel.GetListeElements(False)
                Case EcranAtelier.Epuisette
                    listeEleveurs = EleveurViewModel.GetListeElementsSaufCommun(False)
                Case EcranAtelier.Evremex
                    listeEleveurs = EleveurViewModel.GetListeElementsEvremex()
            End Select
            cboEleveur.ItemsSource = listeEleveurs
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub ChargerListeAteliers()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeAteliers As List(Of Atelier) = Nothing
            ' These flags are set while scanning the eleveur's ateliers and decide which extra
            ' ateliers the HERACLES_PRESENT block may add.
            Dim pasDAtelierAFaireFabrique As Boolean = False
            Dim pasDAtelierSFandRCZ As Boolean = False
            Dim presenceAtelierCarryOver As Boolean = False
            ' Clearing the source also drops any previous atelier selection before the new list is
            ' built.
            cboAtelier.ItemsSource = Nothing
            Select Case typePageAtelier
                Case EcranAtelier.ITK
                    ' ITK lists every atelier linked to the eleveur through AtelierEleveur.
                    listeAteliers = (From aes In Declarations.db.AtelierEleveur
                                    Where aes.Code_eleveur = EleveurEnCoursITK.Code_eleveur
                                    Let aet = aes.AtelierX
                                    Order By aet.NomTraduction
                                    Select aet).ToList

                Case EcranAtelier.Epuisette
                    listeAteliers = AtelierEleveurViewModel.GetListeAteliersTypeEpuistte(EleveurEnCoursITK.Code_eleveur)

                    ' Verifier si presence atelier fabrique
                    ' Si presence fabrique, verifier si on a une production
                    ' Si production fabrique, on peut faire S/FCr/RCZ
                    Dim listeSuppressionAtelier As New List(Of Atelier)

                    ' Removals are collected in a separate list, because removing from
                    ' listeAteliers inside this For Each would break the enumeration.
                    For Each itemAtelier In listeAteliers
                        Select Case itemAtelier.Code_atelier
                            ' Atelier 3 is kept only if the eleveur has at least one
                            ' ProductionEleveur row for atelier 3.
                            Case 3
                                Dim prodFab = Declarations.db.ProductionEleveur.Where(Function(pe) pe.Code_eleveur = EleveurEnCoursITK.Code_eleveur).
                                    Where(Function(pe) pe.Code_atelier = 3).ToList

                                If prodFab.Count = 0 Then
                                    listeSuppressionAtelier.Add(itemAtelier)
                                End If
                            ' Atelier 4 or 7 allows atelier 15 to be added later; atelier 5 allows
                            ' atelier 13.
                            Case 4, 7
                                pasDAtelierSFandRCZ = True
                            Case 5
                                presenceAtelierCarryOver = True
                        End Select
                    Next


                    For Each atelierASupp In listeSuppressionAtelier
                        listeAteliers.Remove(atelierASupp)
                    Next

                    ' When atelier 6 is linked to the eleveur, atelier 16 may be added.
                    Dim presenceAtelierEvremexCross = AtelierEleveurRepository.IsAtelierPresent(EleveurEnCoursITK.Code_eleveur, 6)
                    If presenceAtelierEvremexCross = True Then
                        pasDAtelierAFaireFabrique = True
                    End If

                    If Declarations.HERACLES_PRESENT Then
                        ' Candidates are ateliers referenced by TypeEpuisette with
                        ' Bilan_economique_manuel set; Distinct is needed because several
                        ' TypeEpuisette rows can point to the same atelier.
                        Dim listeConditionnement = (From typeEp In db.TypeEpuisette
                                    Let aet = typeEp.AtelierX
                                    Where aet.Bilan_economique_manuel = True
                                    Order By aet.NomTraduction
                                    Select aet).Distinct

                        For Each item In listeConditionnement
                            ' Example: an eleveur with atelier 3 (having production) and atelier 7
                            ' gets atelier 15 added; 13 needs atelier 5 and 16 needs atelier 6.
                            If (item.Code_atelier = 15 And pasDAtelierSFandRCZ) Or
                                (presenceAtelierCarryOver And item.Code_atelier = 13) Or
                                (pasDAtelierAFaireFabrique And item.Code_atelier = 16) Then

                                ' Avoids listing an atelier twice when the eleveur is already
                                ' linked to it.
                                If listeAteliers.Contains(item) = False Then
                                    listeAteliers.Add(item)
                                End If
                            End If
                        Next
                    End If

                Case EcranAtelier.Evremex
                    listeAteliers = AtelierEleveurRepository.GetListeElementsEvremexByCodeEleveur(EleveurEnCoursITK.Code_eleveur)
            End Select

            ' Sorting again merges the added ateliers into alphabetical order. If no case matched,
            ' listeAteliers is Nothing, this query throws, and the Catch leaves the combo empty.
            listeAteliers = (From itemAtelier In listeAteliers Order By itemAtelier.NomTraduction).ToList

            cboAtelier.ItemsSource = listeAteliers
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Restores the starting state, in which nothing can be validated until an eleveur and then an
    ''' atelier are chosen.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ucBandeauButtons.btnValider.Visibility = Visibility.Collapsed
        grdAtelier.Visibility = Visibility.Collapsed
        ucBandeauButtons.btnHeracles.Visibility = Visibility.Collapsed
    End Sub
#End Region

#Region "Evenements"
    Private Sub CboEleveurSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboEleveur.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If IsNothing(cboEleveur.SelectedItem) = False Then
            EleveurEnCoursITK = cboEleveur.SelectedItem

            ChargerListeAteliers()

            ' A failed load leaves ItemsSource Nothing, so the grid is not made visible in that
            ' case.
            If IsNothing(cboAtelier.ItemsSource) = False Then
                grdAtelier.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub CboAtelierSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboAtelier.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The Else branch runs when the list is cleared or reloaded, so Valider never stays
        ' visible without a selected atelier.
        If IsNothing(cboAtelier.SelectedItem) = False Then
            AtelierEnCoursITK = cboAtelier.SelectedItem
            ucBandeauButtons.btnValider.Visibility = Visibility.Visible
        Else
            AtelierEnCoursITK = Nothing
            ucBandeauButtons.btnValider.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The Icownic flag decides whether the empty page is a new CalculVide or the one returned
        ' by RenvoiePageVide.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.NavigationService.Navigate(New CalculVide)
        Else
            Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub

    Private Sub BtnOKClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Param_Eleveur receives this page, whose public fields hold the current eleveur and
        ' atelier, together with the mode.
        Dim fenetreParamEleveur As New Param_Eleveur()
        fenetreParamEleveur.InitITKEpuisette(Me, typePageAtelier)
        MyMainWindow.fraCadreCentral.Navigate(fenetreParamEleveur)
    End Sub

    Private Sub BtnHeraclesClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnHeraclesClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Hosts LienHeracles in a WindowVide owned by the main window; ShowDialog blocks until
        ' that window is closed.
        Dim ucHeracles As New LienHeracles
        ucHeracles.CacherAlarm()
        Dim fenetreHeracles As New WindowVide
        fenetreHeracles.Owner = MyMainWindow
        fenetreHeracles.Content = ucHeracles
        fenetreHeracles.ShowLancement()

        fenetreHeracles.ShowDialog()
    End Sub
#End Region

End Class
