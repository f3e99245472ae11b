' Handles the event side of the breeder settings page: F2 editing in the three criteria grids,
' reactions to the two calculation lists, side-menu navigation, switching between read-only and
' edit mode, and deleting, archiving or recovering calculations. The F2 handler puts a template
' cell into edit mode, then uses EnumVisual to find, clear and focus the first TextBox inside it.
' A menu selection is turned into its position in ListeMenus. The first three positions are fixed
' screens, and any later one is a concrete workshop identified by its Code. EcranEnCours is set
' before the screen opens. Edit-mode switching only acts when
' GestionInterfaces.ApplicationJalveLio.Icownic is true.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows

Imports System.Globalization.CultureInfo
Imports System.Reflection
Imports SelectionCultureModels
Imports SelectionCriteresModels
Imports System.Windows.Shapes


Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

#Region "EVENEMENTS (Sous menu sélectionné)"

    ''' <summary>
    ''' Depth-first search below myVisual for the first TextBox. When one is found, it is stored in
    ''' ue and its text is emptied. ue is both input and result: callers pass a starting value and
    ''' detect success because the reference has changed. If no TextBox exists, ue keeps the value
    ''' passed in.
    ''' </summary>
    Private Sub EnumVisual(ByVal myVisual As System.Windows.Media.Visual, ByRef ue As Visual)
        Dim i As Integer
        ' Retrieve the number of children of the visual object. 
        Dim vChildsCount As Integer = VisualTreeHelper.GetChildrenCount(myVisual)

        ' Iterate through the children, recursively .
        For i = 0 To vChildsCount - 1
            Dim mChildVisual As Visual = VisualTreeHelper.GetChild(myVisual, i)

            If TypeOf mChildVisual Is TextBox Then
                Dim tstTxt As TextBox = mChildVisual
                ue = tstTxt
                tstTxt.Text = ""
                ' This stops the loop at the current depth. Outer levels stop as well once ue has
                ' changed.
                Exit For
            Else
                ' Keeping the value from before the recursion shows whether a deeper level found a
                ' TextBox, so this level can stop as well.
                Dim ueAvant As Visual = ue
                EnumVisual(mChildVisual, ue)
                If ue IsNot ueAvant Then Exit For
            End If
        Next i

    End Sub

    ''' <summary>
    '''Procedure de commencement d'edition pour des controles de type combobox et datepicker
    ''' </summary>
    Private Sub MyDataGridKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles dgCriteresElevage.KeyUp, dgCriteresEconomiques.KeyUp, dgCriteresTechniques.KeyUp
        Dim ue As System.Windows.UIElement
        ue = Keyboard.FocusedElement
        ' Only F2 on a focused cell of a template column is handled; every other key or cell type
        ' is left to the grid.
        If e.Key = Key.F2 Then
            If TypeOf ue Is System.Windows.Controls.DataGridCell Then
                If TypeOf DirectCast(ue, System.Windows.Controls.DataGridCell).Column Is System.Windows.Controls.DataGridTemplateColumn Then
                    sender.BeginEdit()
                    ' Focus is read again after BeginEdit, so the search starts from whatever
                    ' element holds focus in edit mode.
                    ue = Keyboard.FocusedElement

                    ' tstTxt starts as the focused element. If no TextBox is found below it, focus
                    ' is simply set back on that same element.
                    Dim tstTxt As Visual = ue
                    EnumVisual(ue, tstTxt)
                    ue = tstTxt
                    Keyboard.Focus(ue)

                End If
            End If
        End If
    End Sub


    Private Sub ucListeCalculs_CalculSelectionChanged() Handles ucListeCalculs.CalculSelectionChanged, ucListeCalculsAtelier.CalculSelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Me.MiseAJourAffichageBoutonAction()
    End Sub


    Private Sub ucListeCalculs_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs, ByVal selectedItem As Calcul) Handles ucListeCalculsAtelier.MyMouseDoubleClick, ucListeCalculs.MyMouseDoubleClick

        ' A double-click opens the selection for modification only when no base transfer is
        ' running, the click's source sits directly inside a ContentPresenter, and an item is
        ' selected.
        If Not transfertBase Then
            Dim parent As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)

            If TypeOf parent Is ContentPresenter And Not IsNothing(selectedItem) Then
                BtnModifierClick(sender, New System.Windows.RoutedEventArgs())
            End If
        End If

    End Sub

    Private Sub ucListeCalculsAtelier_CheckBoxChanged() Handles ucListeCalculsAtelier.CheckBoxChanged
        ' True reloads the workshop calculation list; the general list below passes False.
        ChargerListeCalculs(True)

        Me.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucListeCalculs_CheckBoxChanged() Handles ucListeCalculs.CheckBoxChanged
        ChargerListeCalculs(False)

        Me.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub mnuIcownic_SousMenuSelectionChanged() Handles mnuIcownic.SousMenuSelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' On the first call MenuX is not set yet, so the handler returns before the action buttons
        ' are refreshed.
        If IsNothing(menuView.EcranParametrageModele.MenuX) Then
            'le premier appel. Rien à traiter.
            Exit Sub
        End If
        If menuView.MenuEtat = MenuEtat.Eleveur Then

            ' numMenuX keeps the last index whose entry equals MenuX. If nothing matches, it stays
            ' 0 and the exploitation screen opens. Example: if MenuX is the fourth entry, the
            ' index is 3, so Case Else opens the workshop with MenuX.Code.
            Dim numMenuX As Integer = 0
            For i = 0 To menuView.EcranParametrageModele.ListeMenus.Count - 1
                If menuView.EcranParametrageModele.MenuX.Equals(menuView.EcranParametrageModele.ListeMenus(i)) Then numMenuX = i
            Next

            Select Case numMenuX
                Case 0
                    'EXPLOITATION

                    EcranEnCours = EtatEcran.ECRAN_EXPLOITATION
                    OuvrirFiche()
                    ' After the exploitation or production screen opens, only the base menu
                    ' entries stay visible.
                    CacherAteliersIcownic()


                Case 1
                    ' PRODUCTION

                    EcranEnCours = EtatEcran.ECRAN_EXPLOITATION
                    OuvrirProductions()
                    CacherAteliersIcownic()

                Case 2
                    'ATELIERS

                    EcranEnCours = EtatEcran.ECRAN_ATELIER
                    OuvrirAteliers()

                Case Else
                    'atelier sélectionné

                    EcranEnCours = EtatEcran.ECRAN_ATELIER
                    Dim numAtelier As Integer = menuView.EcranParametrageModele.MenuX.Code
                    OuvrirAtelierConcret(numAtelier, Nothing)
            End Select
        End If

        MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Collapses every menu entry with a nonzero Code. Entries are only hidden here, never shown
    ''' again.
    ''' </summary>
    Public Sub CacherAteliersIcownic()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        For Each menu In menuView.EcranParametrageModele.ListeMenus

            If menu.Code = 0 Then
                'Le code 0 est celui de la table MenuXIcownic, c'est les menus de base (Ateliers, fiche, production...)
                'ne pas désactiver les menus de base
            Else
                menu.Etat.Visible = Visibility.Collapsed
            End If
        Next
    End Sub

    Private Sub btnAjouterProduit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAjouterProduit.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        AjouterProduits()
    End Sub

    Private Sub ucBandeauButtons_BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        EnregistrerModifications()
    End Sub

    Private Sub ActiveEcranModifIcownic()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                ' In add mode the menu stays active; in any other edit the menu is disabled until
                ' editing ends.
                If ActionUtilisateur = EtatEcran.AJOUT Then
                    menuView.Etat.EstActive = True
                Else
                    menuView.Etat.EstActive = False 'menu icownic n'est preque plus visible
                End If
                ucBandeauButtons.ActiverBtnValider()
                ucBandeauButtons.DesactiverBtnModifier()
                ActiverSaisie(True)

            End If
        Catch ex As Exception
            GestionBase.DiscardInsertsAndDeletes()
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Reverses ActiveEcranModifIcownic: the menu is active again, Validate is disabled, Modify is
    ''' enabled, and input is locked.
    ''' </summary>
    Public Sub DesactiverEcranModifIcownic()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                menuView.Etat.EstActive = True
                ucBandeauButtons.DesactiverBtnValider()
                ucBandeauButtons.ActiverBtnModifier()
                ActiverSaisie(False)
            End If
        Catch ex As Exception
            GestionBase.DiscardInsertsAndDeletes()
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

    Public Sub SupprimerCalcul(elementCalcul As Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' SupprimerElement returns False when the calculation cannot be removed. The message
        ' wording then depends on whether the Icownic flavor is running.
        If Not Me.SuppressionCalculModel.SupprimerElement(elementCalcul) Then
            Dim msg As String
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                msg = TraitementChaines.Traduire("Impossible de supprimer ce calcul, il est utilisé dans un programme alimentaire !", False, False, "")
            Else

                msg = TraitementChaines.Traduire("Impossible de supprimer ce calcul, il est utilisé dans un Nutri Road Book ou une épuisette !", False, False, "")
            End If

            FunctionsApplication.MsgBox(msg, MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Archiving and the recovery below delegate to the same model, and their results are not
    ''' checked here.
    ''' </summary>
    Public Sub ArchiverCalcul(elementCalcul As Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Me.SuppressionCalculModel.ArchiverElement(elementCalcul)
    End Sub

    Public Sub RecupererCalcul(elementCalcul As Calcul)
        Me.SuppressionCalculModel.RecupererElement(elementCalcul)

    End Sub

#End Region

End Class
