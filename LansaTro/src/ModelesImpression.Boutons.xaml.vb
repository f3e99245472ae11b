' Drives a WPF page for print templates at three levels (breeder, regional, national), chosen
' through SetModele or Init. It creates or opens a template, ticks its productions and lists their
' unplaced buttons, and lays buttons out on three page canvases. BoutonMouseDown sets the shared
' activeBouton and LockedCorner and captures the mouse. Canvas1MouseMove then resizes from the
' locked corner, or moves the button and snaps it to other buttons. BoutonMouseUp ends the
' gesture. SauvegarderBoutons rewrites the template's button rows, storing each position as a
' percentage of its page.
Imports LansaTro.Declarations
Imports LansaTro.Itineraires
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Windows.Data.Binding


Partial Public Class ModelesImpression
    Inherits Page

    ''' <summary>
    ''' Receives the current canvas's children during a drag; it is only tested for being non-empty
    ''' before snapping.
    ''' </summary>
    Dim list As UIElementCollection

    ''' <summary>
    ''' Canvas of the page being edited; every pointer reading, snap test and edge clamp uses it.
    ''' InitialiserModele resets it to Canvas1.
    ''' </summary>
    Dim ActualCanvas As Canvas
    ''' <summary>
    ''' Ration combo of the page being edited; InitialiserModele resets it to page 1's.
    ''' </summary>
    Dim ActualComboRation As ComboBox
    ''' <summary>
    ''' Guide line drawn from the top to the bottom of the canvas at the snapped left or right edge
    ''' while a button is dragged.
    ''' </summary>
    Dim lineHorizontal As New System.Windows.Shapes.Line
    ''' <summary>
    ''' Guide line drawn across the full canvas width at the snapped top or bottom edge while
    ''' dragging.
    ''' </summary>
    Dim lineVertical As New System.Windows.Shapes.Line
    ''' <summary>
    ''' Removed from the canvas together with the other guide lines at each drag step and on button
    ''' release.
    ''' </summary>
    Dim marginHorizontal As New System.Windows.Shapes.Line
    Dim marginVertical As New System.Windows.Shapes.Line
    ''' <summary>
    ''' Button that drag, resize and wheel scaling act on; hovering, pressing or turning the wheel
    ''' over a button sets it.
    ''' </summary>
    Dim activeBouton As UcBouton
    ''' <summary>
    ''' Button whose characteristics panel is open; set by a right click and read back when the
    ''' panel is validated.
    ''' </summary>
    Dim boutonCaracteristique As UcBouton

    ''' <summary>
    ''' Reset to 0 whenever the editor is reinitialised.
    ''' </summary>
    Dim noPage As Integer

    ''' <summary>
    ''' Corner grabbed at mouse down. Corner.Rien means the gesture moves the button instead of
    ''' resizing it. BoutonMouseUp resets it.
    ''' </summary>
    Dim LockedCorner As Corner
    ''' <summary>
    ''' Level set by SetModele; it chooses which entity types are created, queried and saved.
    ''' </summary>
    Dim EcranModeleEnCours As Location

#Region "Fonctions et procédures événementielles"
    ''' <summary>
    ''' Starts a new, empty template at the current level. Source and working copies are both fresh
    ''' objects, so nothing from the list selection carries over. If the level is none of the three
    ''' cases, neither object is replaced.
    ''' </summary>
    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Select Case EcranModeleEnCours
            Case Location.ELEVEUR
                ModeleSource = New Modele
                ModeleEnCours = New Modele
            Case Location.REGIONAL
                ModeleSource = New ModeleRegional
                ModeleEnCours = New ModeleRegional
            Case Location.NATIONAL
                ModeleSource = New ModeleNational
                ModeleEnCours = New ModeleNational
        End Select
        ModeleEnCours.Image_fond = False
        ModeleSource.Image_fond = False
        ' Binding the form to ModeleEnCours sends edits to the working object, not to
        ' ModeleSource.
        DataContext = ModeleEnCours
        ' Must come after ModeleEnCours is set, because ChargeProductions reads it to tick the
        ' template's productions.
        InitialiserModele()
        AfficherEcran(EtatEcran.AJOUT)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        ucBandeauButtons.AfficherBtnEnregistrer()
    End Sub

    ''' <summary>
    ''' Opens the selected template. A fresh object of the level's type receives a copy of the list
    ''' item, so the form is bound to that object rather than to the item shown in the list.
    ''' </summary>
    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Select Case EcranModeleEnCours
            Case Location.ELEVEUR
                ModeleEnCours = New Modele
            Case Location.REGIONAL
                ModeleEnCours = New ModeleRegional
            Case Location.NATIONAL
                ModeleEnCours = New ModeleNational
        End Select
        ModeleSource = lvModeles.SelectedItem

        ' CopyFrom fills the new working object from the selected template before the form is
        ' bound to it.
        ModeleEnCours.CopyFrom(ModeleSource)
        ModeleEnCours.Image_fond = False
        ModeleSource.Image_fond = False
        DataContext = ModeleEnCours
        InitialiserModele()
        ' Runs after InitialiserModele has cleared the three canvases, so nothing it places there
        ' is wiped by that reset.
        Ouvrir(Nothing, Location.ELEVEUR)
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        txtNom.Focus()

    End Sub

    ''' <summary>
    ''' Reuses the full load of BtnAfficherFicheClick. The order matters: that call sets
    ''' CONSULTATION_FICHE, and this one then overrides it with MODIFICATION and shows the save
    ''' button.
    ''' </summary>
    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        BtnAfficherFicheClick(sender, e)
        AfficherEcran(EtatEcran.MODIFICATION)
        MiseAJourAffichageBoutonAction()
        ucBandeauButtons.AfficherBtnEnregistrer()
    End Sub

    Private Sub LvModelesMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvModeles.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' A double-click on empty space leaves no selection, so nothing is opened.
        If IsNothing(lvModeles.SelectedItem) Then Return
        ' The double-click opens the model the way the visible band button would.
        If ucBandeauButtons.btnModifier.Visibility = Visibility.Visible Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If
    End Sub

    Private Sub LvModelesSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvModeles.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Action buttons depend on whether a template is selected, so they are refreshed on every
        ' change.
        MiseAJourAffichageBoutonAction()
    End Sub


    ''' <summary>
    ''' Resets the editor to page 1: canvases emptied, productions reloaded, button list refreshed,
    ''' combos set to their first item, and only page 1's ration grid shown. When modeleCopie is
    ''' given, the ticked productions come from that template at the typeModeleCopie level instead
    ''' of from ModeleEnCours.
    ''' </summary>
    Private Sub InitialiserModele(Optional modeleCopie As Object = Nothing, Optional typeModeleCopie As Location = Location.ELEVEUR)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ActualCanvas = Canvas1
        ActualComboRation = cboRation_Page1

        Canvas1.Tag = 0
        Canvas2.Tag = 0
        Canvas3.Tag = 0

        noPage = 0
        ' Clearing the children also drops any guide lines and every placed button, so the
        ' placed-button list used by RefreshListBoutons starts empty.
        Canvas1.Children.Clear()
        Canvas2.Children.Clear()
        Canvas3.Children.Clear()

        ' Must precede ChkProductionsClick: RefreshListBoutons returns early while
        ' ProductionEnCours is Nothing. With the canvases now empty, every button of the ticked
        ' productions gets listed.
        ChargeProductions(modeleCopie, typeModeleCopie)
        ChargerListeTypeModele()

        ChkProductionsClick(lvProductions, New System.EventArgs)

        ChargerListeNiveauCI()

        cboRation_Page1.SelectedIndex = 0
        cboRation_Page2.SelectedIndex = 0
        cboRation_Page3.SelectedIndex = 0
        cboNiveau_Page1.SelectedIndex = 0
        cboNiveau_Page2.SelectedIndex = 0
        cboNiveau_Page3.SelectedIndex = 0

        ' All three ration grids and level combos are collapsed first, then only page 1's grid is
        ' shown again, matching the selected tab.
        grdRation1.Visibility = Visibility.Collapsed
        grdRation2.Visibility = Visibility.Collapsed
        grdRation3.Visibility = Visibility.Collapsed

        cboNiveau_Page1.Visibility = Visibility.Collapsed
        cboNiveau_Page2.Visibility = Visibility.Collapsed
        cboNiveau_Page3.Visibility = Visibility.Collapsed

        TabGauche.SelectedItem = Page1
        grdRation1.Visibility = Visibility.Visible
        ChargerRation()
    End Sub

    ''' <summary>
    ''' Fills the copy combo with one entry per level that has at least one template for the current
    ''' technician, region or country. Entries keep the order breeder, regional, national, so an
    ''' empty level shifts the indices. For example, with no regional template, the national entry
    ''' sits at index 1.
    ''' </summary>
    Private Sub ChargerListeTypeModele()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' Clearing first keeps repeated calls from stacking duplicate entries.
            cboCopieModele.Items.Clear()
            Dim nbElem As Integer
            'Modèle éleveur
            nbElem = (From listeElement In db.Modele _
                                        Where (listeElement.Code_user = CODE_TECHNICIEN_BASE) _
                                        And listeElement.Code_region_user = CODE_REGION_BASE).Count
            If (nbElem <> 0) Then _
                cboCopieModele.Items.Add(Traduire("Modèle éleveur", False, False, ""))

            'Modèle regional
            nbElem = (From listeElement In db.ModeleRegional _
                                        Where listeElement.Code_region = CODE_REGION_BASE).Count
            If (nbElem <> 0) Then _
                cboCopieModele.Items.Add(Traduire("Modèle client", False, False, ""))

            'Modèle national
            nbElem = (From listeElement In db.ModeleNational _
                                        Where listeElement.Code_pays = CODE_PAYS_BASE).Count
            If (nbElem <> 0) Then _
                cboCopieModele.Items.Add(Traduire("Modèle national", False, False, ""))
        Catch ex As Exception
            ' A failing query is logged, and the combo keeps whatever entries were added before
            ' it.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the three canvases. With a locked corner and the left button pressed, it resizes.
    ''' With nothing pressed, it sets the cursor that shows what a press would do. When pressed with
    ''' no corner locked, it moves the button centred on the pointer and snaps it to nearby buttons.
    ''' </summary>
    Private Sub Canvas1MouseMove(sender As Object, e As MouseEventArgs) Handles Canvas1.MouseMove, Canvas2.MouseMove, Canvas3.MouseMove

        Dim UcButton = activeBouton
        Dim m As Windows.Point = Mouse.GetPosition(ActualCanvas)
        If Not IsNothing(UcButton) Then
            ' With a locked corner but the left button released, nothing happens. BoutonMouseUp
            ' normally clears the corner before that can occur.
            If e.LeftButton = MouseButtonState.Pressed OrElse LockedCorner = Corner.Rien Then
                If LockedCorner <> Corner.Rien Then
                    If Not UcButton.IsScalable Then
                        Exit Sub
                    End If
                    Dim x, y As Single
                    Dim height, width As Single
                    Dim Echelle As Integer
                    ' The new scale is the dragged height over the current height, anchored at the
                    ' opposite edge. Right and Bottom are read as the right and bottom edge
                    ' coordinates this code writes. Example, SE corner with top 100, height 50,
                    ' pointer at y 160: (160 - 100 + 10) / 50 * 100 = 140.
                    Select Case LockedCorner
                        Case Corner.NW : Echelle = (Canvas.GetBottom(UcButton) - m.Y + 10) / UcButton.Height * 100
                        Case Corner.SE : Echelle = (m.Y - Canvas.GetTop(UcButton) + 10) / UcButton.Height * 100
                        Case Corner.NE : Echelle = (Canvas.GetBottom(UcButton) - m.Y + 10) / UcButton.Height * 100
                        Case Corner.SW : Echelle = (m.Y - Canvas.GetTop(UcButton) + 10) / UcButton.Height * 100

                    End Select

                    If Echelle < 1 Then Echelle = 1
                    ' The button's width and height are multiplied by the same factor, which keeps
                    ' its aspect ratio.
                    width = UcButton.Width * Echelle / 100
                    height = UcButton.Height * Echelle / 100

                    'Remettre l'échelle à un nombre entier entre 40 et 200
                    UcButton.Echelle = 100 * width / UcButton.Image.Width
                    ' The stored scale is relative to the image's native size, not to the current
                    ' size. Example: image width 80 and new width 200 give 250, which is clamped
                    ' to 200, so the width becomes 160.
                    If UcButton.Echelle < 40 Then
                        UcButton.Echelle = 40
                        width = UcButton.Image.Width * UcButton.Echelle / 100
                        height = UcButton.Image.Height * UcButton.Echelle / 100
                    End If
                    If UcButton.Echelle > 200 Then
                        UcButton.Echelle = 200
                        width = UcButton.Image.Width * UcButton.Echelle / 100
                        height = UcButton.Image.Height * UcButton.Echelle / 100
                    End If


                    ' Keeps the opposite corner fixed: NW keeps bottom-right, SE keeps top-left,
                    ' NE keeps bottom-left and SW keeps top-right.
                    Select Case LockedCorner
                        Case Corner.NW : y = Canvas.GetBottom(UcButton) - height : x = Canvas.GetRight(UcButton) - width
                        Case Corner.SE : y = Canvas.GetTop(UcButton) : x = Canvas.GetLeft(UcButton)
                        Case Corner.NE : y = Canvas.GetBottom(UcButton) - height : x = Canvas.GetLeft(UcButton)
                        Case Corner.SW : y = Canvas.GetTop(UcButton) : x = Canvas.GetRight(UcButton) - width

                    End Select

                    'Déterminer si le modèle sort du canvas
                    If y < 0 Then
                        ' Any overflow past the top is cut from the height, and the width is
                        ' rederived from the new scale. Example: y -20 with height 120 gives
                        ' height 100 and y 0.
                        height = height + y
                        y = 0
                        UcButton.Echelle = 100 * height / UcButton.Image.Height
                        width = UcButton.Image.Width * UcButton.Echelle / 100
                    End If
                    If x < 0 Then
                        width = width + x
                        x = 0
                        UcButton.Echelle = 100 * width / UcButton.Image.Width
                        height = UcButton.Image.Height * UcButton.Echelle / 100
                    End If
                    ' The bottom and right checks run after the top and left ones, using the
                    ' canvas's rendered size.
                    If y + height > ActualCanvas.ActualHeight Then
                        height = ActualCanvas.ActualHeight - y
                        UcButton.Echelle = 100 * height / UcButton.Image.Height
                        width = UcButton.Image.Width * UcButton.Echelle / 100
                    End If
                    If x + width > ActualCanvas.ActualWidth Then
                        width = ActualCanvas.ActualWidth - x
                        UcButton.Echelle = 100 * width / UcButton.Image.Width
                        height = UcButton.Image.Height * UcButton.Echelle / 100
                    End If

                    ' All four attached properties are rewritten. Canvas gives Left and Top
                    ' precedence, so Right and Bottom don't move the element; they only keep the
                    ' edge coordinates that the corner logic reads back.
                    UcButton.Height = height
                    UcButton.Width = width
                    Canvas.SetLeft(UcButton, x)
                    Canvas.SetTop(UcButton, y)
                    Canvas.SetBottom(UcButton, y + UcButton.Height)
                    Canvas.SetRight(UcButton, x + UcButton.Width)
                    UcButton.txtEchelle.Text = UcButton.Echelle.ToString & "%"
                    UcButton.MontreEchelle()
                Else 'lockedcorner
                    If Not e.LeftButton = Windows.Input.MouseButtonState.Pressed Then 'Modification du curseur en fonction de sa position
                        ' Only while the pointer is over the button; BoutonMouseLeave clears the
                        ' override when it leaves.
                        If UcButton.IsMouseOver Then
                            ' These corners come from the stored attached properties, so they
                            ' match the last Deplace or resize.
                            Dim right As Single = Canvas.GetRight(UcButton)
                            Dim left As Single = Canvas.GetLeft(UcButton)
                            Dim top As Single = Canvas.GetTop(UcButton)
                            Dim bottom As Single = Canvas.GetBottom(UcButton)
                            ' The move cursor is the default over a button. It is replaced by a
                            ' diagonal cursor within 10 of a corner of a scalable button, which
                            ' are the same zones BoutonMouseDown would lock.
                            Mouse.OverrideCursor = Cursors.SizeAll
                            If UcButton.IsScalable Then
                                ' NW or SE corners give the NWSE cursor; NE or SW give the NESW
                                ' one.
                                If (Math.Abs(m.X - left) < 10 And Math.Abs(m.Y - top) < 10) Or
                                        (Math.Abs(m.X - right) < 10 And Math.Abs(m.Y - bottom) < 10) Then
                                    Mouse.OverrideCursor = Cursors.SizeNWSE
                                ElseIf (Math.Abs(m.X - left) < 10 And Math.Abs(m.Y - bottom) < 10) Or
                                        (Math.Abs(m.X - right) < 10 And Math.Abs(m.Y - top) < 10) Then
                                    Mouse.OverrideCursor = Cursors.SizeNESW
                                End If
                            End If
                        End If
                    Else
                        ' x and y are the top-left corner that puts the pointer at the button's
                        ' centre. Example: width 100 and pointer x 300 give x 250.
                        Dim x As Single = m.X - UcButton.Width / 2
                        Dim y As Single = m.Y - UcButton.Height / 2

                        Dim BoutonX As Boolean
                        list = ActualCanvas.Children
                        If list.Count > 0 Then
                            ' Guide lines from the previous step are removed first, so only the
                            ' current snap is ever drawn.
                            If ActualCanvas.Children.Contains(lineHorizontal) Then ActualCanvas.Children.Remove(lineHorizontal)
                            If ActualCanvas.Children.Contains(lineVertical) Then ActualCanvas.Children.Remove(lineVertical)
                            If ActualCanvas.Children.Contains(marginHorizontal) Then ActualCanvas.Children.Remove(marginHorizontal)
                            If ActualCanvas.Children.Contains(marginVertical) Then ActualCanvas.Children.Remove(marginVertical)
                            Dim isMag As Boolean 'Déterminer si la position en X est magnétique et si c'est la marge et s'il est aligné sur la gauche
                            ' The result is 0 when nothing is near, so a snap that would land
                            ' exactly at x 0 is treated as no snap.
                            Dim leftX As Integer = IsMagneticX(x, UcButton, BoutonX, isMag) 'Récupérer la valeur de la position en X sur le canvas du bouton magné s'il y a lieu
                            If leftX > 0 Then
                                x = leftX
                                lineHorizontal.Stroke = Brushes.LightCoral
                                ' Both IsMagnetic functions set isMag to False, so the line falls
                                ' on the aligned edge: the left one when BoutonX is True, the
                                ' right one otherwise. The 2.5 shifts and thickness 5 below apply
                                ' only when isMag is True.
                                If (BoutonX And Not isMag) Or ((Not BoutonX) And isMag) Then
                                    lineHorizontal.X1 = x
                                    lineHorizontal.X2 = x
                                Else
                                    lineHorizontal.X1 = x + UcButton.Width
                                    lineHorizontal.X2 = x + UcButton.Width
                                End If
                                If (isMag And BoutonX) Then
                                    lineHorizontal.X1 = lineHorizontal.X1 + 2.5
                                    lineHorizontal.X2 = lineHorizontal.X2 + 2.5
                                End If
                                If (isMag And Not BoutonX) Then
                                    lineHorizontal.X1 = lineHorizontal.X1 - 2.5
                                    lineHorizontal.X2 = lineHorizontal.X2 - 2.5
                                End If
                                lineHorizontal.Y1 = 0
                                lineHorizontal.Y2 = ActualCanvas.ActualHeight
                                lineHorizontal.HorizontalAlignment = Windows.HorizontalAlignment.Left
                                lineHorizontal.VerticalAlignment = Windows.VerticalAlignment.Center
                                If isMag Then
                                    lineHorizontal.StrokeThickness = 5
                                Else
                                    lineHorizontal.StrokeThickness = 2
                                End If
                                ActualCanvas.Children.Add(lineHorizontal)
                            End If

                            Dim isMagBottom As Boolean
                            ' Passing isMag again lets IsMagneticY reset it for the vertical snap.
                            Dim TopY As Integer = IsMagneticY(y, UcButton, isMagBottom, isMag)
                            If TopY > 0 Then
                                y = TopY
                                lineVertical.Stroke = Brushes.LightCoral
                                lineVertical.X1 = 0
                                lineVertical.X2 = ActualCanvas.ActualWidth
                                If (isMagBottom And Not isMag) Or ((Not isMagBottom) And isMag) Then
                                    lineVertical.Y1 = y
                                    lineVertical.Y2 = y
                                Else
                                    lineVertical.Y1 = y + UcButton.Height
                                    lineVertical.Y2 = y + UcButton.Height
                                End If
                                If (isMag And isMagBottom) Then
                                    lineVertical.Y1 = lineVertical.Y1 + 2.5
                                    lineVertical.Y2 = lineVertical.Y2 + 2.5
                                End If
                                If (isMag And Not isMagBottom) Then
                                    lineVertical.Y1 = lineVertical.Y1 - 2.5
                                    lineVertical.Y2 = lineVertical.Y2 - 2.5
                                End If
                                lineVertical.HorizontalAlignment = Windows.HorizontalAlignment.Left
                                lineVertical.VerticalAlignment = Windows.VerticalAlignment.Center
                                If isMag Then
                                    lineVertical.StrokeThickness = 5
                                Else
                                    lineVertical.StrokeThickness = 2
                                End If
                                Try
                                    ' A failure to add the line is ignored, so the drag itself
                                    ' still proceeds.
                                    ActualCanvas.Children.Add(lineVertical)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                        'Caser le bouton dans le canvas si on ne souhaite pas le placer ailleurs
                        If y < 0 Then y = 0
                        ' Clamping runs after snapping, so keeping the button inside the canvas
                        ' wins over a snap that would push it out.
                        If x < 0 Then x = 0
                        If y + UcButton.Height > ActualCanvas.ActualHeight Then y = ActualCanvas.ActualHeight - UcButton.Height
                        If x + UcButton.Width > ActualCanvas.ActualWidth Then x = ActualCanvas.ActualWidth - UcButton.Width

                        'déplacer le bouton
                        Deplace(UcButton, y, x)
                    End If  'if overridecursor
                End If 'LockedCorner
            End If 'leftbutton pressed
        End If
    End Sub

    Private Sub Canvas1MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Canvas1.MouseUp, Canvas2.MouseUp, Canvas3.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Clears the cursor override set while hovering or dragging, so the normal cursor returns.
        Mouse.OverrideCursor = Nothing ' Fin de la manipulation : on libère la souris
    End Sub

    ''' <summary>
    ''' Each wheel notch changes the scale of a scalable active button by 5, within 40 to 200, and
    ''' grows or shrinks it around its centre. Example: scale 100 with a native 80 width gives 105
    ''' and width 84, so xResult is -4 and the left edge moves 2 left.
    ''' </summary>
    Private Sub Canvas1MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Canvas1.MouseWheel, Canvas2.MouseWheel, Canvas3.MouseWheel
        If IsNothing(activeBouton) Then
            Exit Sub
        End If
        If Not activeBouton.IsScalable Then
            Exit Sub
        End If
        Dim sngHeight, sngWidth As Single
        Dim ancienneEchelle As Short = activeBouton.Echelle
        If e.Delta > 0 And activeBouton.Echelle < 200 Then activeBouton.Echelle += 5
        If e.Delta < 0 And activeBouton.Echelle > 40 Then activeBouton.Echelle -= 5
        If activeBouton.Echelle <> ancienneEchelle Then
            Dim ratio As Single = activeBouton.Echelle / 100
            Dim xResult As Single = activeBouton.Width - activeBouton.Image.Width * ratio
            Dim yResult As Single = activeBouton.Height - activeBouton.Image.Height * ratio

            Dim x, y As Single
            sngHeight = activeBouton.Image.Height * ratio
            sngWidth = activeBouton.Image.Width * ratio
            x = Canvas.GetLeft(activeBouton) + xResult / 2
            y = Canvas.GetTop(activeBouton) + yResult / 2

            ' If the new size would leave the canvas, the old scale is restored and nothing moves
            ' or resizes.
            If y < 0 Or x < 0 Or y + sngHeight > ActualCanvas.ActualHeight Or x + sngWidth > ActualCanvas.ActualWidth Then
                activeBouton.Echelle = ancienneEchelle
            Else
                activeBouton.Height = sngHeight
                activeBouton.Width = sngWidth

                Canvas.SetLeft(activeBouton, x)
                Canvas.SetTop(activeBouton, y)
                Canvas.SetBottom(activeBouton, y + activeBouton.Height)
                Canvas.SetRight(activeBouton, x + activeBouton.Width)
                activeBouton.txtEchelle.Text = activeBouton.Echelle.ToString + "%"
                activeBouton.MontreEchelle()
            End If
        End If
        ' Marking the event handled stops it bubbling to ancestors, so the wheel doesn't also
        ' scroll the page.
        e.Handled = True
    End Sub

    Private Sub UcCaracteristiqueBoutonFermer(sender As Object, e As EventArgs) Handles ucCaracteristiqueBouton.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Closing hides the panel without copying its list back, so the button keeps its previous
        ' characteristics.
        grdListeCaracteristiques.Visibility = Visibility.Collapsed
    End Sub

    Private Sub UcCaracteristiqueBoutonValider(sender As Object, e As EventArgs) Handles ucCaracteristiqueBouton.Valider
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Relies on a prior right click having set boutonCaracteristique.
        boutonCaracteristique.ListeCaracteristiques = ucCaracteristiqueBouton.ListeCaracteristiques
        grdListeCaracteristiques.Visibility = Visibility.Collapsed

        'Redéfinir l'échelle, la largeur et la hauteur du bouton
        Dim Echelle As Integer = boutonCaracteristique.Echelle
        ' Size is rederived from the scale and the image, with the top-left corner kept. Only the
        ' bottom and right edges are checked, and the scale shrinks to fit. Example: top 300,
        ' canvas height 400 and image height 150 at 100 give height 100.
        Dim width As Single = boutonCaracteristique.Image.Width * Echelle / 100
        Dim height As Single = boutonCaracteristique.Image.Height * Echelle / 100
        Dim top As Single = Canvas.GetTop(boutonCaracteristique)
        Dim left As Single = Canvas.GetLeft(boutonCaracteristique)
        'Déterminer si le bouton sort du canvas
        If top + height > ActualCanvas.ActualHeight Then
            height = ActualCanvas.ActualHeight - top
            boutonCaracteristique.Echelle = 100 * height / boutonCaracteristique.Image.Height
            width = boutonCaracteristique.Image.Width * boutonCaracteristique.Echelle / 100
        End If
        If left + width > ActualCanvas.ActualWidth Then
            width = ActualCanvas.ActualWidth - left
            boutonCaracteristique.Echelle = 100 * width / boutonCaracteristique.Image.Width
            height = boutonCaracteristique.Image.Height * boutonCaracteristique.Echelle / 100
        End If

        boutonCaracteristique.Height = height
        boutonCaracteristique.Width = width
        Canvas.SetLeft(boutonCaracteristique, left)
        Canvas.SetTop(boutonCaracteristique, top)
        Canvas.SetBottom(boutonCaracteristique, top + boutonCaracteristique.Height)
        Canvas.SetRight(boutonCaracteristique, left + boutonCaracteristique.Width)
    End Sub

#End Region

    ''' <summary>Sets the level (breeder, regional or national) whose templates the page edits.</summary>
    Public Sub SetModele(ecran As Location)
        ' Must be called before the band buttons are used, since adding, opening and saving all
        ' switch on this level.
        EcranModeleEnCours = ecran
    End Sub
    ''' <summary>
    ''' Incremented on each press, so the button pressed last is drawn above all the others.
    ''' </summary>
    Private zindex As Integer
    ''' <summary>
    ''' The -1 values stay when the page is opened through SetModele alone; they are passed to the
    ''' characteristics panel as they are.
    ''' </summary>
    Private CodeEleveurEnCours As Integer = -1
    Private CodeAtelierEnCours As Integer = -1
    Private QteMBEnCours As Single = -1

    ''' <summary>Opens the breeder templates from a ration; the ration's breeder, workshop and added
    ''' quantity are handed to the characteristics panel.</summary>
    Public Sub Init(parent As CalculRation, codeEleveur As Integer, codeAtelier As Integer, qteMB As Single)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The breeder, workshop and quantity are stored before the list loads, so any later right
        ' click hands them to the characteristics panel.
        ParentPage = parent
        CodeEleveurEnCours = codeEleveur
        CodeAtelierEnCours = codeAtelier
        QteMBEnCours = qteMB
        SetModele(Location.ELEVEUR)
        ChargerListeElement()
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
    End Sub

    ''' <summary>Codes of the productions linked to a template at its level.</summary>
    Private Function GetListeProductionsModele(ecran As Location, modele As Object) As List(Of Integer)
        ' Regional and national links are also filtered by the base region or country. An object
        ' of another level's type makes CType throw; ChargeProductions catches and logs that.
        Select Case ecran
            Case Location.ELEVEUR
                Return ModeleProductionRepository.GetListeProductions(CType(modele, Modele).Code_modele)
            Case Location.REGIONAL
                Dim codeModele As Integer = CType(modele, ModeleRegional).Code_modele_regional
                Return (From np In db.ModeleRegionalProduction Where np.Code_modele_regional = codeModele And np.Code_region = CODE_REGION_BASE Select np.Code_production).ToList
            Case Location.NATIONAL
                Dim codeModele As Integer = CType(modele, ModeleNational).Code_modele_national
                Return (From np In db.ModeleNationalProduction Where np.Code_modele_national = codeModele And np.Code_pays = CODE_PAYS_BASE Select np.Code_production).ToList
        End Select
        Return New List(Of Integer)
    End Function

    ''' <summary>Codes of the buttons allowed for the given productions and saved for the application.</summary>
    Private Function GetListeBoutonsProductions(codesProductions As IEnumerable(Of Integer)) As List(Of Integer)
        ' Codes from different productions may repeat. Only buttons present in the saved
        ' application list are kept, once each, in that list's order.
        Dim codes As New List(Of Integer)
        For Each codeProduction In codesProductions
            Dim codesBoutons = BoutonViewModel.GetListeCodesByProduction(codeProduction)
            If Not IsNothing(codesBoutons) Then codes.AddRange(codesBoutons)
        Next
        Dim boutonsEnreg = BoutonViewModel.GetListeElements(False)
        ' Without a saved list, no button is allowed at all, whatever the productions.
        If IsNothing(boutonsEnreg) Then Return New List(Of Integer)
        Return (From bouton In boutonsEnreg Where codes.Contains(bouton.Code_bouton) Select bouton.Code_bouton).Distinct.ToList
    End Function

    Private Function GetListeBoutonsDispo(ecran As Location, modele As Object) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim codesProductions = GetListeProductionsModele(ecran, modele)
        ' A missing production list is treated as no productions, which yields no buttons.
        If IsNothing(codesProductions) Then codesProductions = New List(Of Integer)
        Return GetListeBoutonsProductions(codesProductions)
    End Function

    ''' <summary>Lists every production, ticking those of the template (or of the one copied).</summary>
    Private Sub ChargeProductions(modeleCopie As Object, typeModeleCopie As Location)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim codesProductions As List(Of Integer)
            If IsNothing(modeleCopie) Then
                codesProductions = GetListeProductionsModele(EcranModeleEnCours, ModeleEnCours)
            Else
                codesProductions = GetListeProductionsModele(typeModeleCopie, modeleCopie)
            End If
            ' The productions are reloaded each time, so ticks from a previous template don't
            ' carry over.
            ProductionEnCours = ProductionViewModel.GetListeElements()
            For Each production In ProductionEnCours
                ' A Nothing code list leaves every production unticked.
                production.Etat.EstSelectionne = Not IsNothing(codesProductions) AndAlso codesProductions.Contains(production.Code_production)
            Next
            lvProductions.ItemsSource = ProductionEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Ticking or unticking productions only re-filters the button list; buttons already placed
    ''' stay on their pages.
    ''' </summary>
    Private Sub ChkProductionsClick(sender As Object, e As EventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        RefreshListBoutons()
    End Sub

    ''' <summary>Lists the buttons of the ticked productions that are on no page yet.</summary>
    Private Sub RefreshListBoutons()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(ProductionEnCours) Then Return
        Dim codes = GetListeBoutonsProductions(From p In ProductionEnCours Where p.Etat.EstSelectionne Select p.Code_production)
        ' Buttons placed on any of the three pages are excluded, so each button can appear only
        ' once in a template.
        Dim places = (From c In New Canvas() {Canvas1, Canvas2, Canvas3} From b In c.Children.OfType(Of UcBouton)() Where Not IsNothing(b.bouton) Select b.bouton.Code_bouton).ToList
        Dim boutons = BoutonViewModel.GetListeElements(False)
        If IsNothing(boutons) Then Return
        lbButtons.ItemsSource = (From b In boutons Where codes.Contains(b.Code_bouton) AndAlso Not places.Contains(b.Code_bouton)).ToList
    End Sub

    ''' <summary>Width and height in percent of the page: the application's own size, else the button's.</summary>
    Private Function RenvoieLargeur(bouton As BoutonApplicationJalvelio) As Integer
        ' Val reads the leading number; empty or non-numeric text gives 0 and triggers the
        ' fallback to the button's own size. The Double is rounded into the Integer, so "12.5"
        ' becomes 12.
        Dim largeur As Integer = Val(bouton.Largeur_pc)
        If largeur = 0 AndAlso Not IsNothing(bouton.BoutonX) Then largeur = Val(bouton.BoutonX.Largeur_pc)
        Return largeur
    End Function

    Private Function RenvoieHauteur(bouton As BoutonApplicationJalvelio) As Integer
        Dim hauteur As Integer = Val(bouton.Hauteur_pc)
        If hauteur = 0 AndAlso Not IsNothing(bouton.BoutonX) Then hauteur = Val(bouton.BoutonX.Hauteur_pc)
        Return hauteur
    End Function

    ''' <summary>
    ''' Takes y before x. It stores the position in Xpos and Ypos and writes all four attached
    ''' properties, so Right and Bottom stay in step for the corner tests.
    ''' </summary>
    Private Sub Deplace(bouton As UcBouton, y As Single, x As Single)
        bouton.Xpos = x
        bouton.Ypos = y
        Canvas.SetLeft(bouton, x)
        Canvas.SetTop(bouton, y)
        Canvas.SetBottom(bouton, y + bouton.Height)
        Canvas.SetRight(bouton, x + bouton.Width)
    End Sub

    ''' <summary>
    ''' Snaps the left or right edge of the moved button to an edge of another button of the page
    ''' within 10 (the pointer distance of the corner test above). Returns the new left, or 0 when
    ''' nothing is near; BoutonX tells the left edge was aligned. No margin snapping (isMag False).
    ''' </summary>
    Private Function IsMagneticX(x As Single, bouton As UcBouton, ByRef BoutonX As Boolean, ByRef isMag As Boolean) As Integer
        ' Other buttons are scanned in child order, and the first edge within 10 wins. Each edge
        ' is tried against the moved button's left side before its right side. Example: other at
        ' left 200, width 100, moved width 50: x 195 returns 200 with BoutonX True, and x 245
        ' returns 250 with BoutonX False.
        isMag = False
        For Each autre In ActualCanvas.Children.OfType(Of UcBouton)()
            If autre.Equals(bouton) Then Continue For
            For Each bord As Single In {Canvas.GetLeft(autre), Canvas.GetLeft(autre) + autre.Width}
                If Math.Abs(x - bord) < 10 Then
                    BoutonX = True
                    Return bord
                End If
                If Math.Abs(x + bouton.Width - bord) < 10 Then
                    BoutonX = False
                    Return bord - bouton.Width
                End If
            Next
        Next
        Return 0
    End Function

    ''' <summary>Same rule as IsMagneticX for the top and bottom edges; isMagBottom tells the top edge was aligned.</summary>
    Private Function IsMagneticY(y As Single, bouton As UcBouton, ByRef isMagBottom As Boolean, ByRef isMag As Boolean) As Integer
        ' Same scan with top and bottom edges. When nothing matches, isMagBottom is left unchanged
        ' and 0 is returned.
        isMag = False
        For Each autre In ActualCanvas.Children.OfType(Of UcBouton)()
            If autre.Equals(bouton) Then Continue For
            For Each bord As Single In {Canvas.GetTop(autre), Canvas.GetTop(autre) + autre.Height}
                If Math.Abs(y - bord) < 10 Then
                    isMagBottom = True
                    Return bord
                End If
                If Math.Abs(y + bouton.Height - bord) < 10 Then
                    isMagBottom = False
                    Return bord - bouton.Height
                End If
            Next
        Next
        Return 0
    End Function

    ''' <summary>Pressing a button makes it the active one, brings it to the front and, on a
    ''' scalable button, locks the corner under the pointer for resizing.</summary>
    Private Sub BoutonMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Right and bottom are computed from the current size rather than read from the attached
        ' properties.
        activeBouton = sender
        Dim m As Windows.Point = Mouse.GetPosition(ActualCanvas)
        Dim left As Single = Canvas.GetLeft(activeBouton)
        Dim top As Single = Canvas.GetTop(activeBouton)
        Dim right As Single = left + activeBouton.Width
        Dim bottom As Single = top + activeBouton.Height
        LockedCorner = Corner.Rien
        If activeBouton.IsScalable Then
            ' Zones are tested in the order NW, SE, NE, SW. On a button under 20 pixels high or
            ' wide, the zones overlap and the first match wins.
            If Math.Abs(m.X - left) < 10 And Math.Abs(m.Y - top) < 10 Then
                LockedCorner = Corner.NW
            ElseIf Math.Abs(m.X - right) < 10 And Math.Abs(m.Y - bottom) < 10 Then
                LockedCorner = Corner.SE
            ElseIf Math.Abs(m.X - right) < 10 And Math.Abs(m.Y - top) < 10 Then
                LockedCorner = Corner.NE
            ElseIf Math.Abs(m.X - left) < 10 And Math.Abs(m.Y - bottom) < 10 Then
                LockedCorner = Corner.SW
            End If
        End If
        zindex += 1
        Panel.SetZIndex(activeBouton, zindex)
        ' Capturing the mouse keeps move events flowing to the button, and bubbling to the canvas
        ' handler, even when the pointer outruns it.
        activeBouton.CaptureMouse()
    End Sub

    Private Sub BoutonMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Ends the gesture: capture released, corner unlocked, and any guide lines cleared from
        ' the current canvas.
        CType(sender, UcBouton).ReleaseMouseCapture()
        LockedCorner = Corner.Rien
        For Each ligne In {lineHorizontal, lineVertical, marginHorizontal, marginVertical}
            If ActualCanvas.Children.Contains(ligne) Then ActualCanvas.Children.Remove(ligne)
        Next
    End Sub

    Private Sub BoutonMouseMove(sender As Object, e As MouseEventArgs)
        ' Without a pressed button, the button under the pointer becomes the active one.
        If e.LeftButton <> MouseButtonState.Pressed Then activeBouton = sender
    End Sub

    Private Sub BoutonMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' As the wheel event bubbles, the canvas handler then scales this button.
        activeBouton = sender
    End Sub

    Private Sub BoutonMouseEnter(sender As Object, e As MouseEventArgs)
        If e.LeftButton <> MouseButtonState.Pressed Then activeBouton = sender
        ' Only scalable buttons show their scale label on hover.
        If CType(sender, UcBouton).IsScalable Then CType(sender, UcBouton).MontreEchelle()
    End Sub

    Private Sub BoutonMouseLeave(sender As Object, e As MouseEventArgs)
        ' During a drag the label and cursor are kept even when the pointer slips off the button.
        If e.LeftButton = MouseButtonState.Pressed Then Return
        CType(sender, UcBouton).HideEchelle()
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>A right click opens the characteristics of the button.</summary>
    Private Sub BoutonRightButtonMouseDown(sender As Object, e As MouseButtonEventArgs)
        boutonCaracteristique = sender
        ' The panel opens only when Afficher returns True. Marking the click handled keeps it from
        ' reaching the canvas.
        If ucCaracteristiqueBouton.Afficher(boutonCaracteristique.ListeCaracteristiques, EcranModeleEnCours, boutonCaracteristique.RationSelected,
                                            CodeEleveurEnCours, CodeAtelierEnCours, QteMBEnCours) Then
            grdListeCaracteristiques.Visibility = Visibility.Visible
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Rewrites the buttons of the template: the old rows are removed, then each button of each page
    ''' is stored with its position in percent of the page (the inverse of Ouvrir), its scale and
    ''' its characteristics.
    ''' </summary>
    Private Sub SauvegarderBoutons()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' If removing the old rows fails, nothing is inserted.
        If Not SupprimerBoutons() Then Return
        Try
            Dim pages As Canvas() = {Canvas1, Canvas2, Canvas3}
            ' The page index 0 to 2 is what is stored as No_page.
            For page As Integer = 0 To 2
                For Each uc In pages(page).Children.OfType(Of UcBouton)()
                    Dim mb As Object
                    Select Case EcranModeleEnCours
                        Case Location.ELEVEUR
                            mb = New ModeleBouton With {.Code_modele = ModeleEnCours.Code_modele, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE}
                        Case Location.REGIONAL
                            mb = New ModeleRegionalBouton With {.Code_modele_regional = ModeleEnCours.Code_modele_regional, .Code_region = CODE_REGION_BASE}
                        Case Location.NATIONAL
                            mb = New ModeleNationalBouton With {.Code_modele_national = ModeleEnCours.Code_modele_national, .Code_pays = CODE_PAYS_BASE}
                        ' An unknown level skips the button instead of saving a row of the wrong
                        ' type.
                        Case Else
                            Continue For
                    End Select
                    mb.Code_bouton = uc.bouton.Code_bouton
                    mb.Code_illustration = uc.bouton.Code_illustration
                    mb.No_page = page
                    ' Positions are a percentage of the page's Width and Height and are rounded.
                    ' Example: left 150 on a page 600 wide gives 25.
                    mb.Xpos = CInt(Canvas.GetLeft(uc) * 100 / pages(page).Width)
                    mb.Ypos = CInt(Canvas.GetTop(uc) * 100 / pages(page).Height)
                    mb.Echelle = uc.Echelle
                    mb.Statut = 1
                    If Not IsNothing(uc.ListeCaracteristiques) Then
                        For Each car In uc.ListeCaracteristiques
                            ' Each characteristic is tagged with its page and the template code of
                            ' the current level, and queued in the same submit as its button.
                            car.No_page = page
                            Select Case EcranModeleEnCours
                                Case Location.ELEVEUR
                                    car.Code_modele = ModeleEnCours.Code_modele
                                    db.CaracteristiqueModeleBouton.InsertOnSubmit(car)
                                Case Location.REGIONAL
                                    car.Code_modele_regional = ModeleEnCours.Code_modele_regional
                                    db.CaracteristiqueModeleRegionalBouton.InsertOnSubmit(car)
                                Case Location.NATIONAL
                                    car.Code_modele_national = ModeleEnCours.Code_modele_national
                                    db.CaracteristiqueModeleNationalBouton.InsertOnSubmit(car)
                            End Select
                        Next
                    End If
                    Select Case EcranModeleEnCours
                        Case Location.ELEVEUR
                            db.ModeleBouton.InsertOnSubmit(mb)
                        Case Location.REGIONAL
                            db.ModeleRegionalBouton.InsertOnSubmit(mb)
                        Case Location.NATIONAL
                            db.ModeleNationalBouton.InsertOnSubmit(mb)
                    End Select
                Next
            Next
            ' A single SubmitChanges writes all queued rows together. If anything fails, the error
            ' is logged and the pending inserts and deletes are discarded.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
End Class
