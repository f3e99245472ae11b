' Code-behind for a WPF control that shows a ration's products in the dgRation grid and its
' balance in dgBilanRation. A host calls InitialiserEtape4 to get an editable grid or
' InitialiserEtape45 to get a grey read-only one; both set RationEnCours before filling the grid,
' because SetDgRationItemsSource reads it to decide on grouping. Edits trigger
' RationEnCours.RecalculeTout, either when a cell edit ends or, when CALCUL_AUTOMATIQUE is set, on
' key-up once a row's quantity differs from the LigneRationSelectionne snapshot. A hover tooltip
' shows nutrient and price figures, and a percentage box scales all quantities at once.
Imports System.Data.SqlServerCe
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ProduitRation

    ''' <summary>
    ''' Grid key, double-click and right-button events are raised again from the control, with the
    ''' same sender and arguments, so a host can handle them without reaching dgRation.
    ''' </summary>
    Public Event DataGridKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Event DataGridMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
    Public Event DataGridMouseRightButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    Private Sub MyDataGridKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles dgRation.KeyDown
        RaiseEvent DataGridKeyDown(sender, e)
    End Sub

    Private Sub DgRationMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgRation.MouseDoubleClick
        RaiseEvent DataGridMouseDoubleClick(sender, e)
    End Sub

    Private Sub DgRationMouseRightButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgRation.MouseRightButtonUp
        RaiseEvent DataGridMouseRightButtonUp(sender, e)
    End Sub


    ''' <summary>
    ''' Toggles between two cell edits that exceed the intake limit: the first is refused with a
    ''' message and sets it, the next one is accepted and clears it.
    ''' </summary>
    Private MessageErreurAffiche As Boolean = False

    Dim Groups As List(Of GroupRation)
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        TraduireForm(Me)
    End Sub

#Region "Propriétés"
    ''' <summary>
    ''' Snapshot of the selected row, taken from CloneObjet on edit start and on key-down, and
    ''' compared on key-up to detect a changed quantity.
    ''' </summary>
    Public Property LigneRationSelectionne As ProduitCalcul = Nothing
    ''' <summary>
    ''' Ration shown by the grid; while it is Nothing, column 3 stays hidden, tooltips do nothing
    ''' and SetDgRationItemsSource empties the grid.
    ''' </summary>
    Public Property RationEnCours As Ration
#End Region

#Region "Méthodes"
    ''' <summary>
    ''' The advice label and percentage panel are shown first and then hidden as needed. When
    ''' planRationnement is False and the ration is loading a calculation, the advice label is
    ''' collapsed. For an alternative ration the grid sources, colour and read-only state are left
    ''' as they were.
    ''' </summary>
    Public Sub InitialiserEtape4(ByVal planRationnement As Boolean, ByVal ration As Ration, ByVal rationAlternative As Boolean)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.RationEnCours = ration

        lblConseilRation.Visibility = Visibility.Visible
        stkPourcentage.Visibility = Visibility.Visible
        ration.ChargerListeCorrections()
        If planRationnement = False Then
            If ration.ChargementCalcul Then
                lblConseilRation.Visibility = Visibility.Collapsed
            End If
        End If
        If rationAlternative = False Then
            Try
                ' If grouping the product list throws, any pending cell edit is cancelled and
                ' committed and the ungrouped list is bound directly.
                Me.SetDgRationItemsSource(ration.EtapeEnCours.Donnees.ListeProduitCumulee)
            Catch ex As Exception
                dgRation.CancelEdit()
                dgRation.CommitEdit()
                Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
                dgRation.ItemsSource = ration.EtapeEnCours.Donnees.ListeProduitCumulee
            End Try

            dgBilanRation.ItemsSource = ration.BilanRation
        End If

        RafraichitContenuRation()
        If rationAlternative = False Then

            ' Black text and editable cells undo the grey read-only look that InitialiserEtape45
            ' sets.
            Dim coul As Color = Color.FromRgb(0, 0, 0)
            dgRation.Foreground = New SolidColorBrush(coul)
            dgRation.IsReadOnly = False
            ration.CreationCalcul = False
        End If


    End Sub

    ''' <summary>
    ''' Step 4.5 view: the same cumulated product list, but the cells are read-only, the text is
    ''' grey (90,90,90) and the advice label and percentage panel are collapsed.
    ''' </summary>
    Public Sub InitialiserEtape45(RationEnCours As Ration)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.RationEnCours = RationEnCours

        lblConseilRation.Visibility = Visibility.Collapsed
        stkPourcentage.Visibility = Visibility.Collapsed
        SetDgRationItemsSource(RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee)

        Dim coul As Color = Color.FromRgb(90, 90, 90)
        dgRation.Foreground = New SolidColorBrush(coul)
        dgRation.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Grouping applies only to the VLDL, VLML and VLFL productions with a semi-complete DAC or
    ''' robot ration; other rations get the plain list. The group names are added up front, so the
    ''' groups keep the repository's order, and WPF shows predefined groups even when they are
    ''' empty.
    ''' </summary>
    Public Sub SetDgRationItemsSource(produits As List(Of ProduitCalcul))
        Dim groupesProduits As List(Of GroupeProduit) = GroupRepository.ChargerListeGroups()
        Dim propertyGroupDescription = New PropertyGroupDescription("Group.Name")

        For Each gpProduit As GroupeProduit In groupesProduits
            propertyGroupDescription.GroupNames.Add(gpProduit.Nom)
        Next

        If Not IsNothing(Me.RationEnCours) Then
            If {CodesProductions.VLDL, CodesProductions.VLML, CodesProductions.VLFL}.Contains(Me.RationEnCours.Code_production) Then
                If {CodesTypeRation.RationSemiComleteDAC, CodesTypeRation.RationSemiComleteRobot}.Contains(Me.RationEnCours.Code_type_ration) Then
                    If Not IsNothing(produits) AndAlso produits.Count > 0 Then


                        For Each produit In produits
                            ' A group code for which Val gives 0, such as an empty or non-numeric
                            ' one, is treated as group 1.
                            If Val(produit.Code_groupe_produit) = 0 Then
                                produit.Code_groupe_produit = 1
                            End If
                            ' The code is used as a 1-based position in the repository list: code
                            ' 3 takes groupesProduits(2). Codes must therefore stay between 1 and
                            ' the number of groups.
                            produit.GroupeProduitX = groupesProduits(produit.Code_groupe_produit - 1)
                        Next
                        Dim groupingView As New ListCollectionView(produits)
                        groupingView.GroupDescriptions.Add(propertyGroupDescription)

                        dgRation.ItemsSource = groupingView
                    Else
                        ' The source is reset to Nothing first, so the grid drops the previous
                        ' grouped view before it gets a new empty list.
                        dgRation.ItemsSource = Nothing
                        dgRation.ItemsSource = New List(Of ProduitCalcul)
                    End If
                Else
                    dgRation.ItemsSource = produits
                End If
            Else
                dgRation.ItemsSource = produits
            End If
        Else
            dgRation.ItemsSource = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Column 3 is shown only while exactly two products of the MSFI type have no dry-matter
    ''' quantity. The check runs only at step 4, so at step 4.5 the current layout is left as it is.
    ''' </summary>
    Public Sub RafraichitContenuRation()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim nombreProduitsMS As Integer = 0
        If IsNothing(RationEnCours) Then
            dgRation.Columns(3).Visibility = Visibility.Collapsed
            dgBilanRation.Columns(3).Visibility = Visibility.Collapsed
            CacherPourcentage()
        Else
            If RationEnCours.EtapeEnCours.Numero <> 4 Then
                Exit Sub
            End If
            If Not IsNothing(RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee) Then
                For Each produit As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
                    If Not IsNothing(produit) Then
                        If Not IsNothing(produit.Code_produit) Then
                            Dim CodeProduit = produit.Code_produit
                            If IsNothing(produit.ProduitX) Then
                                ' A missing product reference is looked up by code and stored on
                                ' the row, so later refreshes reuse it.
                                produit.ProduitX = ProduitViewModel.GetElementByCode(CodeProduit)
                            End If
                            If Not IsNothing(produit.ProduitX) Then
                                If produit.ProduitX.EstUnTypeMSFI AndAlso IsNothing(produit.Quantite_MS) Then
                                    nombreProduitsMS = nombreProduitsMS + 1
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' For example, with one or three such products the column is hidden and column 0 gets
            ' its wider width.
            If nombreProduitsMS = 2 Then
                dgRation.Columns(3).Visibility = Visibility.Visible
                dgBilanRation.Columns(3).Visibility = Visibility.Visible
                AfficherPourcentage()
            Else
                dgRation.Columns(3).Visibility = Visibility.Collapsed
                dgBilanRation.Columns(3).Visibility = Visibility.Collapsed
                CacherPourcentage()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Column 0 is 50 units narrower (130 instead of 180) while the percentage column is visible.
    ''' </summary>
    Public Sub AfficherPourcentage()
        dgRation.Columns(0).Width = 130
        dgBilanRation.Columns(0).Width = 130
    End Sub

    Public Sub CacherPourcentage()
        dgRation.Columns(0).Width = 180
        dgBilanRation.Columns(0).Width = 180
    End Sub

#End Region

#Region "EvénementsDataGrid"

    Private Sub DgRationBeginningEdit(sender As System.Object, e As System.Windows.Controls.DataGridBeginningEditEventArgs) Handles dgRation.BeginningEdit
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The snapshot is taken before the cell changes, so key-up can compare the edited row
            ' with it.
            LigneRationSelectionne = CType(CloneObjet(dgRation.SelectedItem), ProduitCalcul)
            If e.Column.Equals(colRationMS) Then
                ' DataContext is late-bound here; a row whose object reports IsReadOnly cannot
                ' have its dry-matter cell edited.
                If e.Row.DataContext.IsReadOnly Then
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DgRationCellEditEnding(sender As System.Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgRation.CellEditEnding

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The limit is 1.5 times the ration's MSTI need: with MSTI 20, any value above 30 is
        ' refused once, with the edit kept open. Ending the same edit again accepts it and
        ' recalculates.
        If (e.EditingElement.DataContext.Quantite_ms > (1.5 * RationEnCours.EtapeEnCours.Donnees.Besoins.MSTI)) Then
            If MessageErreurAffiche = False Then
                MsgBox(Traduire("Attention, vous dépassez la capacité d'ingestion pour ce produit !"))
                e.Cancel = True
                MessageErreurAffiche = True
            Else
                MessageErreurAffiche = False
                RafraichitContenuRation()
                RationEnCours.RecalculeTout()
            End If
        Else
            ' In automatic mode the recalculation happens in DgRationKeyUp instead, so it is not
            ' done twice here.
            If Not CALCUL_AUTOMATIQUE Then
                RafraichitContenuRation()
                RationEnCours.RecalculeTout()
            End If
        End If
        ' Focus goes back to the editor, so after a refused value the user can correct it at once.
        e.EditingElement.Focus()
    End Sub

    Private Sub DgRationKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles dgRation.KeyDown
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(dgRation.SelectedItem) Then
            LigneRationSelectionne = CType(CloneObjet(dgRation.SelectedItem), ProduitCalcul)
        End If
    End Sub

    ''' <summary>
    ''' Works only in automatic mode. If the selected row is the same product as the snapshot and
    ''' its gross or dry quantity differs under Val (snapshot MB 10, now 12), the ration is
    ''' refreshed and recalculated and the snapshot is taken again. If another product is selected,
    ''' only the snapshot is renewed.
    ''' </summary>
    Private Sub DgRationKeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles dgRation.KeyUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If CALCUL_AUTOMATIQUE Then
                If Not (IsNothing(LigneRationSelectionne)) AndAlso Not IsNothing(dgRation.SelectedItem) Then
                    Dim produitSelectionne As ProduitCalcul
                    produitSelectionne = CType(dgRation.SelectedItem, ProduitCalcul)
                    If IsNothing(produitSelectionne) Then
                        Exit Sub
                    End If
                    If produitSelectionne.Code_produit = LigneRationSelectionne.Code_produit Then
                        If Val(produitSelectionne.Quantite_MB) <> Val(LigneRationSelectionne.Quantite_MB) OrElse Not (Val(produitSelectionne.Quantite_MS) = Val(LigneRationSelectionne.Quantite_MS)) Then
                            RafraichitContenuRation()
                            Me.RationEnCours.RecalculeTout()

                            If Not IsNothing(dgRation.SelectedItem) Then
                                LigneRationSelectionne = CType(CloneObjet(dgRation.SelectedItem), ProduitCalcul)
                            End If
                        End If
                    Else
                        If Not IsNothing(dgRation.SelectedItem) Then
                            LigneRationSelectionne = CType(CloneObjet(dgRation.SelectedItem), ProduitCalcul)
                        End If
                    End If
                Else
                    If Not IsNothing(dgRation.SelectedItem) Then
                        LigneRationSelectionne = CType(CloneObjet(dgRation.SelectedItem), ProduitCalcul)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

#End Region

#Region "GestionToolTip"
    ''' <summary>
    ''' A fresh ToolTip is created on each entry, except when there is no ration or at step 4.5,
    ''' where the grid has none. DgRationMouseMove fills it in.
    ''' </summary>
    Private Sub DgRationMouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles dgRation.MouseEnter
        dgRation.ToolTip = Nothing
        If IsNothing(RationEnCours) Then
            Exit Sub
        ElseIf RationEnCours.EtapeEnCours.Numero = 4.5 Then
            Exit Sub
        End If

        dgRation.ToolTip = New ToolTip
    End Sub

    Private Sub DgRationMouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles dgRation.MouseLeave
        Try
            If IsNothing(RationEnCours) Then
                Exit Sub
            ElseIf RationEnCours.EtapeEnCours.Numero = 4.5 Then
                Exit Sub
            End If
            ' When the grid has no tooltip, reading IsOpen throws and the empty Catch ends the
            ' handler.
            dgRation.ToolTip.IsOpen = False
        Catch
        End Try
    End Sub

    Private Sub DgRationMouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles dgRation.MouseMove
        If IsNothing(RationEnCours) Then
            Exit Sub
        ElseIf RationEnCours.EtapeEnCours.Numero = 4.5 Then
            Exit Sub
        End If
        Dim produitSelectionne As ProduitCalcul
        ' OriginalSource is the element under the pointer; its DataContext is a ProduitCalcul only
        ' over a product row, so elsewhere the tooltip is closed.
        produitSelectionne = TryCast(e.OriginalSource.DataContext, ProduitCalcul)

        If IsNothing(produitSelectionne) Then
            If IsNothing(dgRation.ToolTip) Then
                dgRation.ToolTip = New ToolTip()
            End If
            dgRation.ToolTip.IsOpen = False
            Exit Sub
        End If
        ' SingleOrDefault gives Nothing when the product has no entry for the nutrient code and
        ' throws if there are several, so there must be at most one entry per product and nutrient
        ' code.
        Dim nutrimentMS As NutrimentsRationEnCours = (From nutr As NutrimentsRationEnCours In RationEnCours.ListeNutrimentsEnCours _
                                         Where nutr.Code_produit = produitSelectionne.Code_produit _
                                         And nutr.Code_nutriment = RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeUFL).Select(Function(nutr) nutr).SingleOrDefault

        Dim nutrimentMB As NutrimentsRationEnCours = (From nutr As NutrimentsRationEnCours In RationEnCours.ListeNutrimentsEnCours _
                Where nutr.Code_produit = produitSelectionne.Code_produit _
                And nutr.Code_nutriment = RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT()(0)).Select(Function(nutr) nutr).SingleOrDefault

        ' The second part of the tooltip is labelled with the name of the first code returned by
        ' RenvoieCodeMAT, the same code used for nutrimentMB.
        Dim txtNutriment As String = RenvoieNom(CStr(RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT()(0)), "NUTRIMENT")


        Dim strToolTip As String = ""

        If Not IsNothing(nutrimentMS) Then
            ' Each value is shown on the basis flagged by its Ms field, with the name of nutrient
            ' 1 as the label for that basis, or "MB" otherwise.
            strToolTip = Traduire("UF : ")
            If nutrimentMS.Ms Then
                strToolTip = strToolTip & Arrondi(nutrimentMS.ValeurMS) & "(" & RenvoieNom(1, "NUTRIMENT") & ")"
            Else
                strToolTip = strToolTip & Arrondi(nutrimentMS.ValeurMB) & "(" & Traduire("MB") & ")"
            End If
        End If

        If Not IsNothing(nutrimentMB) Then
            If nutrimentMB.Ms Then
                strToolTip = strToolTip & " / " & txtNutriment & " : " & Arrondi(nutrimentMB.ValeurMS) & "(" & RenvoieNom(1, "NUTRIMENT") & ")"
            Else
                strToolTip = strToolTip & " / " & txtNutriment & " : " & Arrondi(nutrimentMB.ValeurMB) & "(" & Traduire("MB") & ")"
            End If
        End If

        strToolTip = strToolTip & " / " & Traduire("Prix") & " : "
        ' The price comes from ProduitCalculInfoX when its Prix_kg is set and from ProduitX
        ' otherwise; the two branches format it the same way.
        If Not IsNothing(produitSelectionne.ProduitCalculInfoX.Prix_kg) Then
            If produitSelectionne.ProduitCalculInfoX.Prix_ms Then
                strToolTip = strToolTip & Format(produitSelectionne.ProduitCalculInfoX.Prix_kg, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & RenvoieNom(1, "NUTRIMENT") & ")"
            Else
                Dim ratioNutrimentMSSurMB As Single = 0
                Dim nutrimentMSSurMB As NutrimentsRationEnCours = (From nutr As NutrimentsRationEnCours In RationEnCours.ListeNutrimentsEnCours _
                                              Where nutr.Code_produit = produitSelectionne.Code_produit _
                                              And nutr.Code_nutriment = 1).Select(Function(nutr) nutr).SingleOrDefault
                If Not IsNothing(nutrimentMSSurMB) Then
                    ratioNutrimentMSSurMB = nutrimentMSSurMB.Valeur
                End If

                ' A price that is not per dry matter is scaled by this product's value for
                ' nutrient code 1, taken as a percentage: 20 × 35 / 100 gives 7. With no such
                ' entry the ratio stays 0, so 0 is shown. "##0.##" keeps at most two decimals.
                strToolTip = strToolTip & Format(produitSelectionne.ProduitCalculInfoX.Prix_kg * ratioNutrimentMSSurMB / 100, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & Traduire("MB") & ")"

            End If
        Else
            If produitSelectionne.ProduitX.Prix_ms Then
                strToolTip = strToolTip & Format(produitSelectionne.ProduitX.Prix_kg, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & RenvoieNom(1, "NUTRIMENT") & ")"
            Else
                Dim ratioNutrimentMSSurMB As Single = 0
                Dim nutrimentMSSurMB As NutrimentsRationEnCours = (From nutr As NutrimentsRationEnCours In RationEnCours.ListeNutrimentsEnCours _
                                              Where nutr.Code_produit = produitSelectionne.Code_produit _
                                              And nutr.Code_nutriment = 1).Select(Function(nutr) nutr).SingleOrDefault
                If Not IsNothing(nutrimentMSSurMB) Then
                    ratioNutrimentMSSurMB = nutrimentMSSurMB.Valeur
                End If

                strToolTip = strToolTip & Format(produitSelectionne.ProduitX.Prix_kg * ratioNutrimentMSSurMB / 100, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & Traduire("MB") & ")"
            End If
        End If

        dgRation.ToolTip.Content = strToolTip
        dgRation.ToolTip.IsOpen = True
    End Sub
#End Region

#Region "AppliquerPourcentage"
    ''' <summary>
    ''' Scales every row by the typed percentage: 150 turns 10 into 15. The dry-matter quantity is
    ''' scaled when it is set; otherwise the gross quantity is scaled, and rows with neither are
    ''' left alone. The ration is then recalculated once.
    ''' </summary>
    Private Sub BtnAppliquerClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAppliquer.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim pourcentage As Single
        Dim multiPourcentage As Single

        ' Text that does not parse with the invariant culture, such as "1,5", or a negative value,
        ' such as "-5", is refused before anything changes.
        If Not (Single.TryParse(txtPourcentageRation.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, pourcentage) AndAlso txtPourcentageRation.Text <> "") OrElse pourcentage < 0 Then
            MsgBox(Traduire("Saisissez un pourcentage positif"))
            Exit Sub
        End If

        Mouse.OverrideCursor = Cursors.Wait
        btnAppliquer.IsEnabled = False
        ' Pending messages are pumped so the wait cursor and the disabled button show before the
        ' recalculation runs.
        System.Windows.Forms.Application.DoEvents()

        multiPourcentage = Single.Parse(txtPourcentageRation.Text, System.Globalization.CultureInfo.InvariantCulture)

        ' ItemsSource is either the plain list or the grouped ListCollectionView. Cast handles
        ' both, and ToList fixes the set of rows before their quantities change.
        For Each produit As ProduitCalcul In dgRation.ItemsSource.Cast(Of ProduitCalcul).ToList()
            If Not IsNothing(produit.Quantite_MS) Then
                produit.Quantite_MS = produit.Quantite_MS * multiPourcentage / 100
            ElseIf Not IsNothing(produit.Quantite_MB) Then
                produit.Quantite_MB = produit.Quantite_MB * multiPourcentage / 100
            End If
        Next

        RationEnCours.RecalculeTout()

        ' Cursor and button are restored and messages pumped again, so the result shows right
        ' away.
        Mouse.OverrideCursor = Cursors.Arrow
        btnAppliquer.IsEnabled = True
        System.Windows.Forms.Application.DoEvents()


    End Sub

    ''' <summary>
    ''' On each key release, any character other than a digit or '.' is removed and the value is
    ''' rewritten as a number, with the caret moved to follow. For "1a2" with the caret at 2, the
    ''' text becomes "12" and the caret 1.
    ''' </summary>
    Private Sub TxtPourcentageKeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtPourcentageRation.KeyUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim caracAutorises As String() = New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "."}
        Dim caracSaisis As String = txtPourcentageRation.Text
        Dim caracFin As String
        Dim selPos As Integer = txtPourcentageRation.SelectionStart
        Dim decalage As Integer

        For i As Integer = 0 To txtPourcentageRation.Text.Length - 1
            caracFin = txtPourcentageRation.Text.Substring(i, 1)
            Dim autorise As Boolean = caracAutorises.Contains(caracFin)
            If Not autorise Then
                caracSaisis = caracSaisis.Replace(caracFin, String.Empty)
                ' The caret shift is 1 however many characters were removed.
                decalage = 1
            End If
        Next

        ' Text ending in '.', or in a '0' after the '.', is left alone, so typing "12." or "12.0" is
        ' not reformatted to "12" before the decimals are entered. Otherwise "0.##" keeps at most
        ' two decimals ("12.345" becomes "12.35"), and Val stops at a second '.'.
        If Microsoft.VisualBasic.Right(txtPourcentageRation.Text, 1) <> "." And Not (txtPourcentageRation.Text.Contains(".") And Microsoft.VisualBasic.Right(txtPourcentageRation.Text, 1) = "0") And txtPourcentageRation.Text <> "" Then
            txtPourcentageRation.Text = Val(caracSaisis).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
            ' Replacing Text resets the selection, so the caret is set again, shifted left by any
            ' removed character.
            txtPourcentageRation.Select(selPos - decalage, 0)
            txtPourcentageRation.UpdateLayout()
        End If
        ' Also runs when the text was not rewritten, so the caret is set after every key release.
        txtPourcentageRation.Select(selPos - decalage, 0)

    End Sub

#End Region

End Class
