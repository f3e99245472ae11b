' Page that passes clicks from its embedded menu control (mnuIcownic) on as its own IPageVide
' events. Menu state comes from the shared MenuIcownicView singleton. On load the page initializes
' that view's modules. On each sub-menu selection it finds the selected entry's position in
' ListeMenus and raises an event: by position in Ration state, or by menu code in Produit state.
' ProduitVide selections also show or hide the sibling entries. Listeners subscribe to the page's
' events and never see the menu control directly.
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class PageVideIcownic
    Implements IPageVide

#Region "Events"
    Public Event BtnEleveurClick() Implements IPageVide.BtnEleveurClick
    Public Event BtnProduitClick() Implements IPageVide.BtnProduitClick
    Public Event BtnProduitRegionalClick() Implements IPageVide.BtnProduitRegionalClick
    Public Event BtnProduitNationalClick() Implements IPageVide.BtnProduitNationalClick
    Public Event BtnProduitMondialClick() Implements IPageVide.BtnProduitMondialClick
    Public Event BtnProduitVideClick() Implements IPageVide.BtnProduitVideClick
    Public Event BtnTransfertProduitClick() Implements IPageVide.BtnTransfertProduitClick
    Public Event BtnRationVideClick() Implements IPageVide.BtnRationVideClick
    Public Event BtnRationClick() Implements IPageVide.BtnRationClick
    Public Event BtnRoadBookClick() Implements IPageVide.BtnRoadBookClick
    Public Event BtnEpuisetteClick() Implements IPageVide.BtnEpuisetteClick
    Public Event BtnEvremexClick() Implements IPageVide.BtnEvremexClick
    Public Event BtnMineralALaCarteClick() Implements IPageVide.BtnMineralALaCarteClick
    Public Event BtnExitClick() Implements IPageVide.BtnExitClick
    Public Event BtnGestionRationsClick() Implements IPageVide.BtnGestionRationsClick
    Public Event BtnChargementMelangeuseClick() Implements IPageVide.BtnChargementMelangeuseClick

    Public Event BtnHistoriquesClick() Implements IPageVide.BtnHistoriquesClick

#End Region

    ''' <summary>
    ''' Singleton view shared with the menu control. Every handler reads MenuX, ListeMenus and
    ''' MenuEtat from it.
    ''' </summary>
    Dim menuView As MenuIcownicView = MenuIcownicView.Instance

    Private Sub BtnEleveueMouseDown() Handles mnuIcownic.BtnEleveurClick
        RaiseEvent BtnEleveurClick()
    End Sub

    ''' <summary>
    ''' A direct Produit click from the menu raises BtnProduitVideClick. In this file,
    ''' BtnProduitClick is raised only from the selection handler, for code Produit.
    ''' </summary>
    Private Sub BtnProduitMouseDown() Handles mnuIcownic.BtnProduitClick
        RaiseEvent BtnProduitVideClick()
    End Sub

    Private Sub BtnRationMouseDown() Handles mnuIcownic.BtnRationVideClick
        RaiseEvent BtnRationVideClick()
    End Sub

    Private Sub BtnCristalRationMouseDown() Handles mnuIcownic.BtnEvremexClick
        ' Evremex in the menu raises BtnMineralALaCarteClick. BtnEvremexClick is never
        ' raised here.
        RaiseEvent BtnMineralALaCarteClick()
    End Sub

    ''' <summary>
    ''' Runs on every Loaded, so modules are re-initialized each time the page is loaded again.
    ''' </summary>
    Private Sub PageVide_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'liaison XML
        menuView.InitModules()
    End Sub

    '=========================================================================================
    ' MenuIcownic_SousMenuSelectionChanged
    '=========================================================================================

    Private Sub mnuIcownic_SousMenuSelectionChanged() Handles mnuIcownic.SousMenuSelectionChanged

        ' With no selected menu, no event is raised and no visibility changes.
        If IsNothing(menuView.EcranParametrageModele.MenuX) Then
            Exit Sub
        End If

        Dim indexMenu As Integer = 0

        ' Keeps the last position whose item Equals MenuX. If nothing matches, indexMenu stays 0
        ' and is handled as the first entry. For example, with MenuX at position 3 in Ration
        ' state, BtnRoadBookClick is raised.
        For i As Integer = 0 To menuView.EcranParametrageModele.ListeMenus.Count - 1
            If menuView.EcranParametrageModele.MenuX.Equals(menuView.EcranParametrageModele.ListeMenus.Item(i)) Then
                indexMenu = i
            End If
        Next

        ' Menu states other than Ration and Produit raise nothing.
        Select Case menuView.MenuEtat

            'MENU RATION
            Case MenuEtat.Ration
                ' Positions above 4 raise no event.
                Select Case indexMenu
                    Case 0
                        RaiseEvent BtnRationClick()
                    Case 1
                        RaiseEvent BtnGestionRationsClick()
                    Case 2
                        RaiseEvent BtnChargementMelangeuseClick()
                    Case 3
                        RaiseEvent BtnRoadBookClick()
                    Case 4
                        RaiseEvent BtnHistoriquesClick()
                End Select

                'MENU PRODUIT
            Case MenuEtat.Produit

                ' In Produit state the event is chosen by the selected item's code, not its
                ' position.
                Select Case menuView.EcranParametrageModele.MenuX.Code

                    Case CodeMenu.ProduitVide
                        ' The first entry reshows the siblings before raising the event.
                        If indexMenu = 0 Then
                            AfficherSousMenu()
                            RaiseEvent BtnProduitVideClick()
                        Else
                            ' Or evaluates both sides. With six entries, position 4 (Count - 2)
                            ' hides the siblings and raises the transfer event. If
                            ' PUBLICATION_CDC_ALIMENT.Disponible is False, any non-zero position
                            ' does the same. Other positions only hide the siblings.
                            If ((indexMenu = menuView.EcranParametrageModele.ListeMenus.Count - 2) Or Not PUBLICATION_CDC_ALIMENT.Disponible) Then
                                CacherSousMenu()
                                RaiseEvent BtnTransfertProduitClick()
                            Else
                                CacherSousMenu()
                            End If
                        End If

                    Case CodeMenu.Produit
                        RaiseEvent BtnProduitClick()
                    Case CodeMenu.ProduitRegional
                        RaiseEvent BtnProduitRegionalClick()
                    Case CodeMenu.ProduitNational
                        RaiseEvent BtnProduitNationalClick()
                    Case CodeMenu.ProduitMondial
                        RaiseEvent BtnProduitMondialClick()
                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Grise et bascule les sous menus
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CacherSousMenu()

        ' Entries coded ProduitVide are skipped so they stay visible, which keeps a way to show
        ' the siblings again.
        For Each m As MenuModele In menuView.EcranParametrageModele.ListeMenus
            If (m.Code <> CodeMenu.ProduitVide) Then
                m.Etat.Visible = Visibility.Collapsed
            End If
        Next

    End Sub

    '=========================================================================================
    ' AfficherSousMenu
    '=========================================================================================
    Private Sub AfficherSousMenu()

        ' Reverses CacherSousMenu and again leaves ProduitVide entries untouched.
        For Each item As MenuModele In menuView.EcranParametrageModele.ListeMenus
            If (item.Code <> CodeMenu.ProduitVide) Then
                item.Etat.Visible = Visibility.Visible
            End If
        Next

    End Sub
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Called after InitializeComponent, so the page's controls already exist when the page is
        ' passed for translation.
        GestionApplication.TraduireForm(Me)

    End Sub

End Class
