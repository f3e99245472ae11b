' Routes keyboard and mouse input on the ration calculation page's data grids to in-place editing,
' product dialogs and the breeder product list overlay. Key presses on template-column cells start
' editing, then search the cell's visual tree for its first TextBox, clear it and give it focus.
' Double-clicking the ration grid shows the product list overlay and disables the calculation
' grid. Closing or validating that overlay restores both. On validation, the chosen products are
' merged into the current step's lists of RationEnCours according to the step code.
Imports System
Imports LansaTro.IxnotecCalc2
Imports Microsoft.Win32
Imports Ionic.Zip
Imports System.Deployment.Application
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Deployment.Internal.CodeSigning
Imports WinSCP
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Reflection
Imports System.Windows.Media
Imports System.Linq
Imports LansaTro.Shared
Imports System.Windows.Interop

Partial Public Class CalculRation
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' For template-column cells, a key press opens the cell for editing in place of the default
    ''' behaviour. Economic criteria and read-only products are filtered out first. Navigation
    ''' keys, F2 and Ctrl combinations keep the default behaviour.
    ''' </summary>
    Private Sub MyDataGridKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles _
    ucProduitRation.DataGridKeyDown,
    dgCriteresEconomiques.KeyDown,
    dgCriteresConduite.KeyDown,
    dgPeriodeEngraissementJB.KeyDown,
    dgCriteresProduction.KeyDown,
    dgCriteresProductionJB.KeyDown,
    dgCriteresElevage.KeyDown

        ' Returning without setting e.Handled leaves the grid's own key handling untouched.
        If EstToucheSansSaisie(e) Then Return
        Dim focusedElement As UIElement = Keyboard.FocusedElement
        If TypeOf focusedElement Is DataGridCell AndAlso TypeOf CType(focusedElement, DataGridCell).Column Is DataGridTemplateColumn Then
            Try
                'Si on est dans l'étape calcul économique
                If TypeOf CType(focusedElement, DataGridCell).DataContext Is CalculCritereEconomique Then
                    ' DataContext is typed Object here, so Etat.EstActive is resolved late-bound.
                    ' Any value other than False ends the handler before the cell enters edit
                    ' mode.
                    If CType(focusedElement, DataGridCell).DataContext.Etat.EstActive <> False Then
                        Return
                    End If
                End If
                'Si on est dans une ration classique
                If TypeOf CType(focusedElement, DataGridCell).DataContext Is ProduitCalcul Then
                    If CType(focusedElement, DataGridCell).DataContext.IsReadOnly = True Then
                        ' Editing is redirected to column 1 of the ration grid's selected row
                        ' instead of the pressed cell. A SelectedIndex of -1 makes Items throw,
                        ' which drops into the Catch and edits the sender instead.
                        ucProduitRation.dgRation.CurrentCell = New DataGridCellInfo(ucProduitRation.dgRation.Items(ucProduitRation.dgRation.SelectedIndex), ucProduitRation.dgRation.Columns(1))
                        ucProduitRation.dgRation.BeginEdit()
                        Return
                    End If
                End If
                ' sender is an Object, so BeginEdit is late-bound. Once the editing template is
                ' built, focus has moved, which is why the focused element is read again.
                sender.BeginEdit()

                focusedElement = Keyboard.FocusedElement
                ' The same variable is passed as the starting visual and as the ByRef result. If a
                ' TextBox is found, focusedElement becomes that TextBox with its text cleared.
                ' Otherwise it stays the cell.
                EnumVisual(focusedElement, focusedElement)
                Keyboard.Focus(focusedElement)
            Catch ex As Exception
                ' After logging, the fallback still opens the cell and focuses its inner TextBox,
                ' so a failure in the DataContext checks does not block editing.
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                sender.BeginEdit()

                focusedElement = Keyboard.FocusedElement
                EnumVisual(focusedElement, focusedElement)
                Keyboard.Focus(focusedElement)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search for the first TextBox under myVisual. The ByRef ue both returns the
    ''' result and signals a find to the callers. For cell → presenter → grid → TextBox, the
    ''' innermost call sets ue, and every caller sees ue differ from its snapshot and leaves its
    ''' loop. A Nothing visual or a tree with no TextBox leaves ue unchanged.
    ''' </summary>
    Private Sub EnumVisual(ByVal myVisual As Visual, ByRef ue As Visual)

        If IsNothing(myVisual) Then
            Return
        End If

        Dim ind As Integer
        For ind = 0 To (VisualTreeHelper.GetChildrenCount(myVisual) - 1)
            Dim child As Visual = CType(VisualTreeHelper.GetChild(myVisual, ind), Visual)
            If TypeOf child Is TextBox Then
                Dim tbChild As TextBox = CType(child, TextBox)
                ue = tbChild
                tbChild.Text = ""
                Exit For
            End If
            ' The snapshot is compared after recursion, because a changed reference is the only
            ' sign that a deeper level found a TextBox.
            Dim ueAvant As Visual = ue
            EnumVisual(child, ue)
            If ue IsNot ueAvant Then
                Exit For
            End If
        Next ind
    End Sub

    ''' <summary>
    ''' F2 is handled on key release for the criteria grids only, not the ration grid. It begins
    ''' editing and focuses the cell's first TextBox, clearing its text like the key-down path.
    ''' </summary>
    Private Sub MyDataGridKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles _
    dgCriteresEconomiques.KeyUp,
    dgCriteresConduite.KeyUp,
    dgPeriodeEngraissementJB.KeyUp,
    dgCriteresProduction.KeyUp,
    dgCriteresProductionJB.KeyUp,
    dgCriteresElevage.KeyUp

        Dim focusedElement As UIElement = Keyboard.FocusedElement
        If e.Key = Key.F2 AndAlso TypeOf focusedElement Is DataGridCell AndAlso TypeOf CType(focusedElement, DataGridCell).Column Is DataGridTemplateColumn Then
            sender.BeginEdit()

            focusedElement = Keyboard.FocusedElement
            EnumVisual(focusedElement, focusedElement)
            Keyboard.Focus(focusedElement)
        End If

    End Sub

    Public Sub RafraichitContenuRation()
        ucProduitRation.RafraichitContenuRation()
    End Sub

    ''' <summary>
    ''' Opens the breeder product list overlay over the calculation grid, which stays disabled until
    ''' the overlay raises Fermer or Valider. Step 4.5 is ignored.
    ''' </summary>
    Private Sub DgRationMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles ucProduitRation.DataGridMouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If RationEnCours.EtapeEnCours.Numero = 4.5 Then    'Etat final existant en passant on retourne dans le grid et tout visible
            Return
        End If
        grdListeProduits.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False
        ucListeProduitsEleveur.Focus()

        ' Every item in the grid's ItemsSource must be a ProduitCalcul, or Cast throws when the
        ' list is built.
        ucListeProduitsEleveur.Init(ucProduitRation.dgRation.ItemsSource.Cast(Of ProduitCalcul).ToList, RationEnCours.EleveurX, RationEnCours)
    End Sub

#Region "Ration Classique"

#Region "Clic droit sur un produit"

    ''' <summary>
    ''' Hosts a Param_Produit control in a modal window owned by the main window. visu is forwarded
    ''' to Init. ShowDialog blocks until the window closes, and then the window and the control are
    ''' disposed. Any exception is written to the log and sent with EnvoieLog instead of
    ''' propagating.
    ''' </summary>
    Private Sub OuvrirPageProduit(produit As ProduitCalcul, visu As Boolean)
        Try
            Using ucProduit As New Param_Produit
                Dim fenetreBidon = New WindowVide
                fenetreBidon.Owner = MyMainWindow
                fenetreBidon.Content = ucProduit
                Try
                    ucProduit.SetProduit(Declarations.Location.ELEVEUR, 0, False)
                    ucProduit.Init(Me, produit, RationEnCours, visu)
                    fenetreBidon.ShowDialog()
                Finally
                    If fenetreBidon IsNot Nothing Then
                        fenetreBidon.Dispose()
                    End If
                End Try
            End Using
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Right-click opens the product editor for the clicked row. In the classic ration the archive
    ''' flag decides visu. On the alternative ration or rationing plan screens, a product already
    ''' used in steps 4, 5 or 6 of the parent ration is forced read-only.
    ''' </summary>
    Private Sub DgRationMouseRightButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles ucProduitRation.DataGridMouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If RationEnCours.EtapeEnCours.Numero = 4.5 Then    'Etat final existant en passant on retourne dans le grid et tout visible
            Return
        End If

        ' Both conditions are always evaluated, since And does not short-circuit.
        If Not RationEnCours.EcranRationAlternative And Not RationEnCours.EcranPlanRationnement Then
            If ucProduitRation.dgRation.SelectedItems.Count > 1 Then
                Return
            End If

            ' dans la fenêtre Produit, MAJ possibles et on ouvre à partir du calcul
            Dim produitSelectionne As ProduitCalcul = TryCast(e.OriginalSource.DataContext, ProduitCalcul)

            ' A click outside a product row gives a DataContext that is not a ProduitCalcul, so
            ' nothing opens.
            If IsNothing(produitSelectionne) Then
                Return
            End If

            OuvrirPageProduit(produitSelectionne, RationEnCours.Archive.GetValueOrDefault())
        Else
            Dim produit As ProduitCalcul = TryCast(e.OriginalSource.DataContext, ProduitCalcul)
            If IsNothing(produit) Then
                Return
            End If
            ' The product's ProduitX is reloaded by code before the dialog opens.
            produit.ProduitX = ProduitViewModel.GetElementByCode(produit.Code_produit, -1, -1)

            'Le produit est en lecture seule s'il est déjà utilisé dans les étapes 4, 5 ou 6
            Dim estUtilise As Boolean = False
            ' SingleOrDefault expects at most one step per number. A missing step is skipped. The
            ' scans stop at the first match, so a product found only in step 5 sets the flag there
            ' and step 6 is never read.
            Dim etape4 As EtapeCalcul = (From et In RationEnCours.RationParent.ListeEtapesCalcul Where et.Numero = 4 Select et).SingleOrDefault()
            If Not IsNothing(etape4) Then
                For Each oProduit As ProduitCalcul In etape4.Donnees.ListeProduitCalcul
                    If oProduit.Code_produit = produit.Code_produit Then
                        estUtilise = True
                        Exit For
                    End If
                Next
            End If
            If Not estUtilise Then
                Dim etape5 As EtapeCalcul = (From et In RationEnCours.RationParent.ListeEtapesCalcul Where et.Numero = 5 Select et).SingleOrDefault()
                If Not IsNothing(etape5) Then
                    For Each oProduit As ProduitCalcul In etape5.Donnees.ListeProduitCalcul
                        If oProduit.Code_produit = produit.Code_produit Then
                            estUtilise = True
                            Exit For
                        End If
                    Next
                End If
                If Not estUtilise Then
                    Dim etape6 As EtapeCalcul = (From et In RationEnCours.RationParent.ListeEtapesCalcul Where et.Numero = 6 Select et).SingleOrDefault()
                    If Not IsNothing(etape6) Then
                        For Each oProduit As ProduitCalcul In etape6.Donnees.ListeProduitCalcul
                            If oProduit.Code_produit = produit.Code_produit Then
                                estUtilise = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            ' Use in a later step overrides the archive flag. Otherwise the archive flag alone
            ' decides read-only mode.
            If estUtilise Then
                OuvrirPageProduit(produit, True)
            Else
                OuvrirPageProduit(produit, RationEnCours.Archive.GetValueOrDefault())
            End If
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Closing without validation only hides the overlay and re-enables the calculation grid. The
    ''' step lists are not changed.
    ''' </summary>
    Private Sub UCListeProduitsEleveurFermer(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucListeProduitsEleveur.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        grdListeProduits.Visibility = Windows.Visibility.Collapsed
        grdCalcul.IsEnabled = True
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' ItemsSource is cleared first so the grid rebinds even when the same list instance is passed
    ''' back.
    ''' </summary>
    Public Sub RafraichitEtape4(listeProduits As System.Collections.Generic.List(Of ProduitCalcul))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucProduitRation.dgRation.ItemsSource = Nothing
        ucProduitRation.SetDgRationItemsSource(listeProduits)
        ucProduitRation.RafraichitContenuRation()
    End Sub
    Private Sub UCListeProduitsEleveurValider(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucListeProduitsEleveur.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        grdListeProduits.Visibility = Windows.Visibility.Collapsed
        grdCalcul.IsEnabled = True

        ' CodeEtape selects how the chosen products are merged. Any other code only hides the
        ' overlay and restores the cursor.
        Select Case ucListeProduitsEleveur.CodeEtape
            Case 5
                ' The current grid rows and their distinct product codes are passed with the
                ' overlay results to AjouterProduitCalcul, whose returned list becomes the step's
                ' cumulated list.
                Dim listeProduits As List(Of ProduitCalcul) = ucProduitRation.dgRation.ItemsSource.Cast(Of ProduitCalcul).ToList
                Dim listeProduitsInt As List(Of Integer) = New List(Of Integer)
                If Not IsNothing(listeProduits) Then
                    listeProduitsInt = listeProduits.Select(Function(item) item.Code_produit).Distinct().ToList()
                End If

                Dim listeProduitsCumules As List(Of ProduitCalcul) = New List(Of ProduitCalcul)
                listeProduitsCumules = RationEnCours.AjouterProduitCalcul(ucListeProduitsEleveur.ListeResultats, listeProduitsInt, listeProduits)

                RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee = listeProduitsCumules

                ' ListeProduitCalcul is rebuilt from the cumulated list with CopyFrom.
                ' ProduitCalculInfoX is then assigned explicitly on each copy.
                RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
                'copier la liste des produits cumules dans la liste des produits calcul
                For Each oProduitCumule As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
                    Dim oProduitCalc As New ProduitCalcul
                    oProduitCalc.CopyFrom(oProduitCumule)
                    oProduitCalc.ProduitCalculInfoX = oProduitCumule.ProduitCalculInfoX
                    RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Add(oProduitCalc)
                Next

                ' The grid is rebound only after the full recalculation, so it shows the
                ' recalculated rows.
                RationEnCours.RecalculeTout()
                ucProduitRation.dgRation.ItemsSource = Nothing
                ucProduitRation.SetDgRationItemsSource(listeProduitsCumules)
                ucProduitRation.RafraichitContenuRation()

            Case 11
                'Afficher la liste des produits dans l'écran CI
                Dim listeProduits As List(Of ProduitCalcul) = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul
                Dim listeProduitsInt As List(Of Integer) = New List(Of Integer)
                If Not IsNothing(listeProduits) Then
                    listeProduitsInt = listeProduits.Select(Function(item) item.Code_produit).Distinct().ToList()
                End If
                Dim listeProduitsCumules As List(Of ProduitCalcul) = New List(Of ProduitCalcul)

                listeProduitsCumules = RationEnCours.AjouterProduitCalcul(ucListeProduitsEleveur.ListeResultats, listeProduitsInt, listeProduits)

                ' Here the merged list becomes ListeProduitCalcul and feeds the CI view model,
                ' while ListeProduitCumulee starts empty and is refilled below.
                RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul = listeProduitsCumules
                RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)
                RationEnCours.CIViewModel.ListeProduitsCI = listeProduitsCumules

                MiseAJourAffichageBoutonAction()

                ' The cumulated list is the previous step's cumulated products followed by copies
                ' of this step's products. For example, A, B from before plus C gives A, B, C. A
                ' code present in both lists appears twice, since nothing filters duplicates.
                Dim etapePrecedente = RationEnCours.GetEtapePrecedent()
                For Each oProduitEtape4 As ProduitCalcul In etapePrecedente.Donnees.ListeProduitCumulee
                    Dim oProduitCumule As New ProduitCalcul
                    oProduitCumule.CopyFrom(oProduitEtape4)
                    oProduitCumule.ProduitCalculInfoX = oProduitEtape4.ProduitCalculInfoX
                    RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee.Add(oProduitCumule)
                Next

                For Each oProduitEtape4 As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul
                    Dim oProduitCumule As New ProduitCalcul
                    oProduitCumule.CopyFrom(oProduitEtape4)
                    oProduitCumule.ProduitCalculInfoX = oProduitEtape4.ProduitCalculInfoX
                    RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee.Add(oProduitCumule)
                Next
                ' Headers are updated from the merged list before the recalculation runs.
                ucComplementationVL.MettreAJoursEntetes(listeProduitsCumules, RationEnCours)
                RationEnCours.RecalculeTout()

            Case 16
                Dim listeProduits As List(Of ProduitCalcul) = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul
                Dim listeProduitsInt As New List(Of Integer)
                If Not IsNothing(listeProduits) Then
                    ' Unlike codes 5 and 11, the codes passed here are not made distinct.
                    listeProduitsInt = listeProduits.Select(Function(item) item.Code_produit).ToList()
                End If
                Dim listeProduitsCumules As List(Of ProduitCalcul) = New List(Of ProduitCalcul)
                listeProduitsCumules = RationEnCours.AjouterProduitCalcul(ucListeProduitsEleveur.ListeResultats, listeProduitsInt, listeProduits)
                RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul = listeProduitsCumules
                RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

                ' The cumulated list is built the same way as for code 11, with the previous
                ' step's cumulated products first.
                Dim etapePrecedente = RationEnCours.GetEtapePrecedent()
                For Each oProduitEtape15 As ProduitCalcul In etapePrecedente.Donnees.ListeProduitCumulee
                    Dim oProduitCumule As New ProduitCalcul
                    oProduitCumule.CopyFrom(oProduitEtape15)
                    oProduitCumule.ProduitCalculInfoX = oProduitEtape15.ProduitCalculInfoX
                    RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee.Add(oProduitCumule)
                Next
                For Each oProduitEtape16 As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul
                    Dim oProduitCumule As New ProduitCalcul
                    oProduitCumule.CopyFrom(oProduitEtape16)
                    oProduitCumule.ProduitCalculInfoX = oProduitEtape16.ProduitCalculInfoX
                    RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee.Add(oProduitCumule)
                Next
                ' The rationing table, plan, ration grid and plan warning are refreshed only after
                ' both lists have been rebuilt.
                RationEnCours.TableauRationnement.RafraichitListeProduits()
                ucComplementationBE.RafraichitPlanRationnement()
                ucProduitRation.RafraichitContenuRation()
                'RAZ avertissement
                ucComplementationBE.AfficheAvertissementPlanEngraissement()
        End Select
        ' The wait cursor set at the start is replaced by the arrow cursor only here, after the
        ' selected case has finished.
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

#End Region

    ''' <summary>
    ''' Double-clicking a breeding criterion row shows an entry panel. Code 4 shows the environment
    ''' panel and code 5 the potential panel. Other codes do nothing.
    ''' </summary>
    Private Sub DgCriteresElevageMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgCriteresElevage.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim platin As Object = e.OriginalSource.DataContext
        ' The Equals test skips clicks whose DataContext is the ration itself rather than a
        ' criterion row.
        If Not IsNothing(platin) AndAlso Not platin.Equals(RationEnCours) Then
            If TypeOf platin Is CalculCritereElevage Then
                If platin.Code_critere_elevage = 4 Then
                    Me.grdSaisieEnvironnement.Visibility = Windows.Visibility.Visible
                End If
                If platin.Code_critere_elevage = 5 Then
                    Me.grdSaisiePotentiel.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If
    End Sub

    Private Sub DgCriteresElevageMouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgCriteresElevage.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'L'utilisation de originalSource dans le cas de cet evénement qui 
            'Ne remonte pas bien à quel ligne du datagrid il appartient est étrange.
            'Il semble que la MouseUp est capté par l'élément enfant de la row (on pourrai utiliser .Parent mais aucune propriete semble s'appliquer)
            'Or, l'element srouce "OriginalSource" est la bordure de la proppriete et c'est ce qui marche.
            If TypeOf e.OriginalSource Is Border Then
                ' platin is an Object, so EstCheckBox and Valeur are read and written late-bound.
                Dim platin As Object = e.OriginalSource.DataContext

                If Not IsNothing(platin) AndAlso Not platin.Equals(RationEnCours) Then
                    If TypeOf platin Is CalculCritereElevage Then
                        If platin.EstCheckBox Then
                            ' Valeur toggles between 0 and 1 through Val. A value of "0" becomes
                            ' 1, and any other numeric value, such as "2", becomes 0.
                            If Val(platin.Valeur) = 0 Then
                                platin.Valeur = 1
                            Else
                                platin.Valeur = 0
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
