' Shows a ration's product lines in dgRation and its totals in dgBilanRation, and recalculates the
' ration when quantities are edited. InitialiserEtape4 makes the grid editable with black text and
' shows the percentage controls. InitialiserEtape45 makes it read-only with grey text. Both store
' RationEnCours, set etape4, fill the grid through SetDgRationItemsSource (which groups rows by
' product group only for some production and ration-type codes), and call RafraichitContenuRation
' to decide whether the fourth column is shown. Edits pass through BeginningEdit, CellEditEnding
' and KeyUp, which end in RafraichitContenuRation followed by RationEnCours.RecalculeTout. Mouse
' moves build a tooltip, and some raw grid input is re-raised as public events for the host.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Logique d'interaction pour ProduitRation1.xaml
''' </summary>
Partial Public Class ProduitRation1
    Inherits UserControl

#Region "Déclaration des variables"

    ''' <summary>
    ''' These three events pass grid input on unchanged to the host. dgRation.KeyDown is handled
    ''' twice in this class: MyDataGridKeyDown re-raises it, and DgRationKeyDown takes the row copy.
    ''' </summary>
    Public Event DataGridKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
    Public Event DataGridMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
    Public Event DataGridMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

    ''' <summary>
    ''' Holds the CloneObjet result for the selected row. DgRationKeyUp compares it with the live
    ''' row to decide whether a quantity really changed.
    ''' </summary>
    Public Property LigneRationSelectionne As ProduitCalcul = Nothing
    Public Property RationEnCours As Ration
    ''' <summary>
    ''' Toggles between over-limit edits. The first edit above the intake limit shows the message
    ''' and cancels; the next one is accepted and recalculated, and the flag is reset.
    ''' </summary>
    Dim MessageErreurAffiche As Boolean = False

    'Pour trier les lignes de l'ingrédient avec les groupements dans la ration de l'étape 4
    Dim Groups As List(Of GroupRation)
    ''' <summary>
    ''' Set to True by InitialiserEtape4 and to False by InitialiserEtape45. MettreAJourAffichage
    ''' copies it into each row's IsEtape4.
    ''' </summary>
    Dim etape4 As Boolean = True

    ''' <summary>
    ''' Enumerates whatever ItemsSource holds, whether a plain list or the grouped
    ''' ListCollectionView, so each bound row receives the current etape4 value. Nothing rows are
    ''' skipped, and nothing happens without a ration or a source.
    ''' </summary>
    Private Sub MettreAJourAffichage()
        If Not IsNothing(RationEnCours) AndAlso Not IsNothing(dgRation.ItemsSource) Then
            ' Rows are updated only when the grid has an ItemsSource.
            For Each ligneRation As ProduitCalcul In dgRation.ItemsSource
                If Not IsNothing(ligneRation) Then
                    ligneRation.IsEtape4 = etape4
                End If
            Next
        End If
    End Sub

    Private Sub MyDataGridKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles dgRation.KeyDown
        RaiseEvent DataGridKeyDown(sender, e)
    End Sub

    Private Sub DgRationMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgRation.MouseDoubleClick
        RaiseEvent DataGridMouseDoubleClick(sender, e)
    End Sub

    Private Sub DgRationMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgRation.MouseRightButtonUp
        RaiseEvent DataGridMouseRightButtonUp(sender, e)
    End Sub

#End Region

#Region "Constructeurs"

    ''' <summary>
    ''' TraduireForm must run after InitializeComponent so that the named controls it works on
    ''' already exist.
    ''' </summary>
    Public Sub New()
        ' cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez tout code d'initialisation après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)
    End Sub

#End Region


#Region "Initialiser une étape"
    ''' <summary>
    ''' Entry point for the editable step. The corrections list is loaded before the grid is filled.
    ''' When rationAlternative is True, the grid sources, colour, read-only state and CreationCalcul
    ''' are all left as they were.
    ''' </summary>
    Public Sub InitialiserEtape4(planRationnement As Boolean, ration As Ration, rationAlternative As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        etape4 = True

        RationEnCours = ration

        lblConseilRation.Visibility = Windows.Visibility.Visible
        stkPourcentage.Visibility = Windows.Visibility.Visible

        ration.ChargerListeCorrections()

        ' The advice label is hidden only when this is not a rationing plan and the ration was
        ' loaded from a calculation; in every other case it stays visible.
        If planRationnement = False Then
            If ration.ChargementCalcul = True Then
                lblConseilRation.Visibility = Windows.Visibility.Hidden
            End If
        End If

        If rationAlternative = False Then
            Try
                SetDgRationItemsSource(ration.EtapeEnCours.Donnees.ListeProduitCumulee)
            Catch ex As Exception
                ' If grouping fails, any pending cell edit is closed first, then the raw list is
                ' bound without grouping so the grid still shows the products.
                dgRation.CancelEdit()
                dgRation.CommitEdit()
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

                dgRation.ItemsSource = ration.EtapeEnCours.Donnees.ListeProduitCumulee
            End Try
            dgBilanRation.ItemsSource = ration.BilanRation
        End If

        ' Reads ListeProduitCumulee directly rather than the grid, so it does not depend on which
        ' source was bound just above.
        RafraichitContenuRation()
        If rationAlternative = False Then
            Dim coul As Color = Color.FromRgb(0, 0, 0)
            dgRation.Foreground = New SolidColorBrush(coul)
            dgRation.IsReadOnly = False
            ' Cleared only on the non-alternative path, at the same time the grid becomes
            ' editable.
            ration.CreationCalcul = False
        End If

        txtHeader.Text = TraitementChaines.Traduire("Contenu de la ration", False, False, "")

        ' Uses the same production and ration-type test as SetDgRationItemsSource, so the header
        ' reads "base ration" exactly when the grid shows grouped rows.
        If {Declarations.CodesProductions.VLDL, Declarations.CodesProductions.VLML, Declarations.CodesProductions.VLFL}.Contains(CType(RationEnCours.Code_production, Declarations.CodesProductions)) Then
            If {Declarations.CodesTypeRation.RationSemiComleteDAC, Declarations.CodesTypeRation.RationSemiComleteRobot}.Contains(CType(RationEnCours.Code_type_ration, Declarations.CodesTypeRation)) Then
                txtHeader.Text = TraitementChaines.Traduire("Contenu de la ration de base (hors complémentation individuelle)", False, False, "")
            End If
        End If

        ' Runs last so that every row in the source just bound gets IsEtape4 = True.
        MettreAJourAffichage()
    End Sub

    ''' <summary>
    ''' The parameter shares the property's name, so Me. is needed to assign the property.
    ''' </summary>
    Public Sub InitialiserEtape45(RationEnCours As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        etape4 = False
        Me.RationEnCours = RationEnCours

        lblConseilRation.Visibility = Windows.Visibility.Hidden
        stkPourcentage.Visibility = Windows.Visibility.Hidden

        ' Called before the grid is bound; because the method reads the ration's list directly,
        ' this order works.
        RafraichitContenuRation()
        SetDgRationItemsSource(RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee)

        ' Grey text together with IsReadOnly marks the rows as non-editable at this step.
        Dim coul As Color = Color.FromRgb(90, 90, 90)
        dgRation.Foreground = New SolidColorBrush(coul)
        dgRation.IsReadOnly = True
        MettreAJourAffichage()
    End Sub

#End Region

#Region "Fontions liées aux DataGrids"

    'Groupement par groupe de produit
    Public Sub SetDgRationItemsSource(produits As List(Of ProduitCalcul))

        'Pour le détail du tri par groupes d'ingrédients (5 étapes)
        Dim listeGroupsProduits = GroupRepository.ChargerListeGroups

        ' Groups rows through the nested property path GroupeProduitX.Nom. Adding every group name
        ' from the repository fixes the group order to the repository order.
        Dim groupDescription As PropertyGroupDescription = New PropertyGroupDescription("GroupeProduitX.Nom")
        For Each groupe In listeGroupsProduits
            groupDescription.GroupNames.Add(groupe.Nom)
        Next

        ' Without a ration the grid is emptied. With one, grouping applies only to the three
        ' listed production codes combined with the two semi-complete ration types.
        If Not IsNothing(RationEnCours) Then
            If {Declarations.CodesProductions.VLDL, Declarations.CodesProductions.VLML, Declarations.CodesProductions.VLFL}.Contains(CType(RationEnCours.Code_production, Declarations.CodesProductions)) Then
                If {Declarations.CodesTypeRation.RationSemiComleteDAC, Declarations.CodesTypeRation.RationSemiComleteRobot}.Contains(CType(RationEnCours.Code_type_ration, Declarations.CodesTypeRation)) Then
                    'la ration ne comporte pas de complémentation individuelle (donc produit DAC)
                    'on affiche le détail (avec les groupes)
                    If Not IsNothing(produits) AndAlso produits.Count > 0 Then

                        'Dans le cas de la ration semi-complète en vache laitière, l'onglet 5 affiche les produits ingrédients de la ration de base en les groupant comme dans l'onglet 4
                        For Each produit As ProduitCalcul In produits
                            ' Val turns a group code of 0 or a non-numeric code into 0, and such
                            ' rows are moved to group 1. The code is then used as a 1-based index,
                            ' e.g. code 3 gives ElementAt(2), the third loaded group. Codes must
                            ' therefore lie between 1 and the number of groups loaded.
                            If Val(produit.Code_groupe_produit) = 0 Then
                                produit.Code_groupe_produit = 1
                            End If
                            produit.GroupeProduitX = listeGroupsProduits.ElementAt(produit.Code_groupe_produit - 1)
                        Next

                        ' The view wraps the same ProduitCalcul objects, so edits made in the grid
                        ' still reach the ration's list.
                        Dim cvist As ListCollectionView = New ListCollectionView(produits)
                        cvist.GroupDescriptions.Add(groupDescription)
                        dgRation.ItemsSource = cvist
                    Else
                        ' With no products, an empty list is bound instead of Nothing, so the grid
                        ' keeps a non-null source that other handlers can enumerate.
                        dgRation.ItemsSource = Nothing
                        dgRation.ItemsSource = New List(Of ProduitCalcul)
                    End If

                Else
                    'ration semi-complète avec complémentation
                    dgRation.ItemsSource = produits
                End If
            Else
                ' For other productions the list is bound directly, without group headers.
                dgRation.ItemsSource = produits
            End If
        Else
            dgRation.ItemsSource = Nothing
        End If

    End Sub
#End Region

#Region "Afficher le contenu de la ration"
    'Afficher les unités dans la Black list en tenant compte du produit et de l'étape en cours
    Sub RafraichitContenuRation()
        ' The fourth column of both grids, and the narrower first column, are shown only at step 4
        ' when exactly two lines hold an MSFI-type product with no Quantite_MS. For example, one
        ' or three such lines keep the column hidden. With no ration or at another step, the
        ' method hides the column and returns early.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nbProduitMSFI As Integer = 0

        If IsNothing(RationEnCours) Then
            dgRation.Columns.Item(3).Visibility = Windows.Visibility.Hidden
            dgBilanRation.Columns.Item(3).Visibility = Windows.Visibility.Hidden
            CacherPourcentage()
            Exit Sub
        End If

        If RationEnCours.EtapeEnCours.Numero <> 4 Then
            dgRation.Columns.Item(3).Visibility = Windows.Visibility.Hidden
            dgBilanRation.Columns.Item(3).Visibility = Windows.Visibility.Hidden
            CacherPourcentage()
            Exit Sub
        End If

        If Not IsNothing(RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee) Then
            For Each Lignecalcul As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
                If Not IsNothing(Lignecalcul) AndAlso Not IsNothing(Lignecalcul.Code_produit) Then
                    Dim codeProduit As Integer = Lignecalcul.Code_produit
                    ' A missing product is looked up by code and stored on the line, so later
                    ' calls reuse it.
                    If IsNothing(Lignecalcul.ProduitX) Then Lignecalcul.ProduitX = ProduitViewModel.GetElementByCode(codeProduit, -1, -1)
                    If Not IsNothing(Lignecalcul.ProduitX) Then
                        ' Only lines whose Quantite_MS is still empty are counted.
                        If Lignecalcul.ProduitX.EstUnTypeMSFI AndAlso IsNothing(Lignecalcul.Quantite_MS) Then
                            nbProduitMSFI = nbProduitMSFI + 1
                        End If

                    End If
                End If
            Next
        End If


        If nbProduitMSFI = 2 Then
            dgRation.Columns.Item(3).Visibility = Windows.Visibility.Visible
            dgBilanRation.Columns.Item(3).Visibility = Windows.Visibility.Visible
            AfficherPourcentage()
        Else
            dgRation.Columns.Item(3).Visibility = Windows.Visibility.Hidden
            dgBilanRation.Columns.Item(3).Visibility = Windows.Visibility.Hidden
            CacherPourcentage()
        End If

    End Sub

#Region "Afficher ruban Pourcentage "
    ''' <summary>
    ''' A first column of 130 leaves room for the extra column; CacherPourcentage restores 180 when
    ''' it is hidden.
    ''' </summary>
    Sub AfficherPourcentage()
        'Affichage du ruban "Pourcentage" à l'étape 4
        dgRation.Columns(0).Width = 130
        dgBilanRation.Columns(0).Width = 130
    End Sub

    Sub CacherPourcentage()
        'on élargit la première colonne quand le "Pourcentage" est masqué
        dgRation.Columns(0).Width = 180
        dgBilanRation.Columns(0).Width = 180
    End Sub

#End Region

#Region "Gestion de l'édition ligne par ligne"

    'Acquérir la ligne pour ne pas modifier la ligne s'il n'y a pas de valeur à 0
    Private Sub DgRationBeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs) Handles dgRation.BeginningEdit
        ' Copies the row before the edit starts. An MS edit is cancelled on read-only rows, and an
        ' MB edit is cancelled when the row's Etat is not active. DataContext is accessed
        ' late-bound, so its members are resolved at run time.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            LigneRationSelectionne = CloneObjet(dgRation.SelectedItem)
            If e.Column.Equals(colRationMS) Then
                If e.Row.DataContext.IsReadOnly Then
                    e.Cancel = True
                End If
            ElseIf e.Column.Equals(colRationMB) Then
                If Not e.Row.DataContext.Etat.EstActive Then
                    e.Cancel = True
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub DgRationCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgRation.CellEditEnding
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The limit is 1.5 times the MSTI requirement. For example, with an MSTI of 20, any value
        ' above 30 triggers the warning.
        If e.EditingElement.DataContext.Quantite_ms > 1.5 * RationEnCours.EtapeEnCours.Donnees.Besoins.MSTI Then
            If Not MessageErreurAffiche Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Attention, vous dépassez la capacité d'ingestion pour ce produit !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                e.Cancel = True
                MessageErreurAffiche = True
            Else
                MessageErreurAffiche = False
                RafraichitContenuRation()
                RationEnCours.RecalculeTout()
            End If
        Else
            ' In manual mode every edit end recalculates. In automatic mode, recalculation happens
            ' here only when the grid totals differ from the first BilanRation line; DgRationKeyUp
            ' handles the other automatic triggers.
            If Declarations.CALCUL_AUTOMATIQUE = False Then
                RafraichitContenuRation()
                RationEnCours.RecalculeTout()
            Else
                Dim qteMsDepuisDataGrid As Single = 0
                Dim qteMbDepuisDataGrid As Single = 0
                Try

                    ' Val turns empty quantities into 0. For example, rows of 10 and 5 MS add up
                    ' to 15, and that sum is compared exactly with BilanRation(0).QuantiteMS.
                    For Each Lignecalcul As ProduitCalcul In dgRation.ItemsSource
                        qteMsDepuisDataGrid += Val(Lignecalcul.Quantite_MS)
                        qteMbDepuisDataGrid += Val(Lignecalcul.Quantite_MB)
                    Next
                    If RationEnCours.BilanRation(0).QuantiteMB <> qteMbDepuisDataGrid _
                                OrElse RationEnCours.BilanRation(0).QuantiteMS <> qteMsDepuisDataGrid Then
                        RafraichitContenuRation()
                        RationEnCours.RecalculeTout()
                    End If

                Catch ex As Exception
                End Try
            End If
        End If

        ' Focus goes back to the editor, including after a cancelled edit.
        e.EditingElement.Focus()
    End Sub

    'Garder en mémoire la ligne sélectionnée avant l'edition avant la modification
    Private Sub DgRationKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles dgRation.KeyDown
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Refreshes the reference copy before each key press, so KeyUp can compare the value from
        ' before the keystroke with the value after it.
        If Not IsNothing(dgRation.SelectedItem) Then LigneRationSelectionne = CloneObjet(dgRation.SelectedItem)
    End Sub

    'Lancer le calcul dès validation de la touche Tab ou Entree
    Private Sub DgRationKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles dgRation.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Works only in automatic mode. If the same product is still selected and its MB or MS
            ' differs from the copy, the ration is recalculated. The copy is then refreshed, so a
            ' repeated key up on an unchanged value does not start a second calculation.
            If Not Declarations.CALCUL_AUTOMATIQUE Then Exit Sub

            If Not IsNothing(LigneRationSelectionne) AndAlso Not IsNothing(dgRation.SelectedItem) Then
                Dim Lignecalcul As ProduitCalcul = dgRation.SelectedItem
                If IsNothing(Lignecalcul) Then Exit Sub

                If Lignecalcul.Code_produit = LigneRationSelectionne.Code_produit Then
                    'Valider l'entree seulement si la valeur est modifiée pour ne pas lancer deux fois le calcul
                    If Not IsEquals(Lignecalcul.Quantite_MB, LigneRationSelectionne.Quantite_MB) OrElse Not IsEquals(Lignecalcul.Quantite_MS, LigneRationSelectionne.Quantite_MS) Then
                        RafraichitContenuRation()
                        RationEnCours.RecalculeTout()
                        'sauvegarde de la ligne
                        If Not IsNothing(dgRation.SelectedItem) Then LigneRationSelectionne = CloneObjet(dgRation.SelectedItem)
                    End If
                Else
                    'sauvegarde de la ligne
                    If Not IsNothing(dgRation.SelectedItem) Then LigneRationSelectionne = CloneObjet(dgRation.SelectedItem)
                End If
            Else
                'sauvegarde de la ligne
                If Not IsNothing(dgRation.SelectedItem) Then LigneRationSelectionne = CloneObjet(dgRation.SelectedItem)
            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#End Region

#Region "Gestion tooltip dans DataGrid Ration"
    Private Sub DgRationMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles dgRation.MouseEnter
        ' The tooltip is cleared, then recreated except at step 4.5, where no tooltip is used.
        dgRation.ToolTip = Nothing

        If IsNothing(RationEnCours) Then Exit Sub
        If RationEnCours.EtapeEnCours.Numero = 4.5 Then Exit Sub

        dgRation.ToolTip = New ToolTip()

    End Sub

    Private Sub DgRationMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles dgRation.MouseLeave
        Try
            If IsNothing(RationEnCours) Then Exit Sub
            If RationEnCours.EtapeEnCours.Numero = 4.5 Then Exit Sub
            dgRation.ToolTip.IsOpen = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tooltip text as UF value, then MAT value, then price, for the product under the
    ''' mouse. SingleOrDefault returns Nothing when no nutrient line matches and throws if several
    ''' match. When the mouse is not over a product, the tooltip is closed.
    ''' </summary>
    Private Sub DgRationMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles dgRation.MouseMove

        If IsNothing(RationEnCours) Then Exit Sub
        If RationEnCours.EtapeEnCours.Numero = 4.5 Then Exit Sub

        'Récupération du produit sur lequel se trouve la souris
        Dim infoProduit As ProduitCalcul = TryCast(e.OriginalSource.DataContext, ProduitCalcul)

        If IsNothing(infoProduit) Then
            'Pas de produit détecté, l'infobulle est fermée
            If (IsNothing(dgRation.ToolTip)) Then dgRation.ToolTip = New ToolTip()
            dgRation.ToolTip.IsOpen = False
            Exit Sub
        End If

        'On recupere l'UF par defaut, s'il y en a une
        Dim rechercheUF = From nutr In RationEnCours.ListeNutrimentsEnCours _
                                 Where nutr.Code_produit = infoProduit.Code_produit And nutr.Code_nutriment = RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeUFL() _
                                 Select nutr
        Dim RechercheUFRation = rechercheUF.SingleOrDefault

        'on récupère la MAT, en MB et en MS
        Dim rechercheMAT = From nutr In RationEnCours.ListeNutrimentsEnCours _
                                 Where nutr.Code_produit = infoProduit.Code_produit And nutr.Code_nutriment = RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT()(0) _
                                 Select nutr
        Dim rechercheMATRation = rechercheMAT.SingleOrDefault

        ' nomUF receives the first code from RenvoieCodeMAT, and RenvoieNom turns that code into
        ' the MAT label; the UFL code is not used here.
        Dim nomUF As String = RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT()(0)

        Dim nomMAT As String = RenvoieNom(nomUF, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION")
        Dim contenuUFMB As String = ""

        If Not IsNothing(RechercheUFRation) Then
            'Cas UFL
            'Presence d'un enregistrement d'alimentation: affichage du contenu en UF/MB
            contenuUFMB = TraitementChaines.Traduire("UF : ", False, False, "")
            ' The Ms flag chooses between ValeurMS and ValeurMB, and sets the unit shown in
            ' brackets to match.
            If RechercheUFRation.Ms Then
                contenuUFMB = contenuUFMB & Arrondi(RechercheUFRation.ValeurMS) & "(" & RenvoieNom(1, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & ")"
            Else
                contenuUFMB = contenuUFMB & Arrondi(RechercheUFRation.ValeurMB) & "(" & TraitementChaines.Traduire("MB", False, False, "") & ")"
            End If
        End If

        If Not IsNothing(rechercheMATRation) Then
            'Presence d'un enregistrement d'alimentation : affichage du contenu en MAT/prix (en MS ou MB)
            If rechercheMATRation.Ms Then
                contenuUFMB = contenuUFMB & " / " & nomMAT & " : " & Arrondi(rechercheMATRation.ValeurMS) & "(" & RenvoieNom(1, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & ")"
            Else
                contenuUFMB = contenuUFMB & " / " & nomMAT & " : " & Arrondi(rechercheMATRation.ValeurMB) & "(" & TraitementChaines.Traduire("MB", False, False, "") & ")"
            End If
        End If

        ' The price label is always added, even when no nutrient line was found.
        contenuUFMB = contenuUFMB & " / " & TraitementChaines.Traduire("Prix", False, False, "") & " : "

        ' A price set on ProduitCalculInfoX takes priority; otherwise the catalogue price from
        ' ProduitX is used.
        If Not IsNothing(infoProduit.ProduitCalculInfoX.Prix_kg) Then 'Si le produit choisi possède un prix 
            If infoProduit.ProduitCalculInfoX.Prix_ms Then 'Si le prix est en MS
                contenuUFMB = contenuUFMB & Format(infoProduit.ProduitCalculInfoX.Prix_kg, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & RenvoieNom(1, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & ")"
            Else 'Sinon le prix est en MB
                Dim qteProduitMB As Single = 0

                Dim proba = From nutr In RationEnCours.ListeNutrimentsEnCours Where nutr.Code_produit = infoProduit.Code_produit And nutr.Code_nutriment = 1 Select nutr

                Dim RechercheRationQuantite = proba.SingleOrDefault

                If Not IsNothing(RechercheRationQuantite) Then
                    qteProduitMB = RechercheRationQuantite.Valeur
                End If

                ' An MB price is Prix_kg times the Valeur of the nutrient line coded 1, divided by
                ' 100. For example, 0.5 × 40 / 100 shows 0.2. With no such line the quantity stays
                ' 0, so the price shows 0.
                contenuUFMB = contenuUFMB & Format(infoProduit.ProduitCalculInfoX.Prix_kg * qteProduitMB / 100, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & TraitementChaines.Traduire("MB", False, False, "") & ")"
            End If
        Else 'Prix du produit issu du catalogue
            If infoProduit.ProduitX.Prix_ms Then 'Si le prix est en MS
                contenuUFMB = contenuUFMB & Format(infoProduit.ProduitX.Prix_kg, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & RenvoieNom(1, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & ")"
            Else
                Dim qteProduitMB As Single = 0
                Dim proba = From nutr In RationEnCours.ListeNutrimentsEnCours Where nutr.Code_produit = infoProduit.Code_produit And nutr.Code_nutriment = 1 Select nutr
                Dim RechercheRationQuantite = proba.SingleOrDefault

                If Not IsNothing(RechercheRationQuantite) Then
                    qteProduitMB = RechercheRationQuantite.Valeur
                End If

                ' Same computation as above, but using the catalogue price.
                contenuUFMB = contenuUFMB & Format(infoProduit.ProduitX.Prix_kg * qteProduitMB / 100, "##0.##") & " " & SYMBOLE_MONETAIRE & "(" & TraitementChaines.Traduire("MB", False, False, "") & ")"
            End If
        End If

        ' The tooltip was created by MouseEnter, or by the no-product branch above.
        dgRation.ToolTip.Content = contenuUFMB
        dgRation.ToolTip.IsOpen = True
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Scales each line by a percentage read with invariant culture, so "." is the decimal
    ''' separator. Empty, unparsable or negative input is refused.
    ''' </summary>
    Private Sub BtnAppliquerClick(sender As Object, e As RoutedEventArgs) Handles btnAppliquer.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim valDouble As Single
        If Not Single.TryParse(txtPourcentageRation.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, valDouble) OrElse txtPourcentageRation.Text = "" OrElse valDouble < 0 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Saisissez un pourcentage positif", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        ' The wait cursor and disabled button are set and DoEvents lets them render before the
        ' loop runs. The same steps are undone at the end.
        Mouse.OverrideCursor = Cursors.Wait
        btnAppliquer.IsEnabled = False
        System.Windows.Forms.Application.DoEvents()

        Dim Pourcentage As Single = Single.Parse(txtPourcentageRation.Text, System.Globalization.CultureInfo.InvariantCulture)

        ' The items are copied into a list before the loop. Each line is scaled on Quantite_MS
        ' when set, otherwise on Quantite_MB, and lines with neither are left alone. For example,
        ' 80 turns an MS of 10 into 8.
        For Each Ligne As ProduitCalcul In dgRation.ItemsSource.Cast(Of ProduitCalcul).ToList
            If Not IsNothing(Ligne.Quantite_MS) Then
                Ligne.Quantite_MS = (Ligne.Quantite_MS * Pourcentage) / 100
            ElseIf Not IsNothing(Ligne.Quantite_MB) Then
                Ligne.Quantite_MB = (Ligne.Quantite_MB * Pourcentage) / 100
            End If
        Next

        ' Recalculates once after all lines are scaled, not after each line.
        RationEnCours.RecalculeTout()

        Mouse.OverrideCursor = Cursors.Arrow
        btnAppliquer.IsEnabled = True
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Strips every character other than digits and "." after each key. decpospoint becomes 1 if
    ''' anything was removed, whatever the number of characters, and the caret is moved back by that
    ''' amount.
    ''' </summary>
    Private Sub TxtPourcentageKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtPourcentageRation.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim tabEntiers As String() = New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "."}
        Dim bug As String = txtPourcentageRation.Text
        Dim letexte As String
        Dim pospoint As Integer = txtPourcentageRation.SelectionStart
        Dim decpospoint As Integer

        For Index As Integer = 0 To txtPourcentageRation.Text.Length - 1
            letexte = txtPourcentageRation.Text.Substring(Index, 1)
            If Not tabEntiers.Contains(letexte) Then
                bug = bug.Replace(letexte, String.Empty)
                decpospoint = 1
            End If
        Next
        ' Text ending in "." or in a "0" after the "." is left alone so a decimal part can still be
        ' typed. Otherwise the value is reformatted to at most two decimals.
        If Right(txtPourcentageRation.Text, 1) <> "." And Not (txtPourcentageRation.Text.Contains(".") And Right(txtPourcentageRation.Text, 1) = "0") And txtPourcentageRation.Text <> "" Then
            ' Val stops at the first character it cannot read, and "0.##" keeps at most two
            ' decimals and drops trailing zeros.
            txtPourcentageRation.Text = Val(bug).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
            txtPourcentageRation.Select(pospoint - decpospoint, 0)
            txtPourcentageRation.UpdateLayout()
        End If
        ' The caret is placed here even when no reformatting took place, using the same offset.
        txtPourcentageRation.Select(pospoint - decpospoint, 0)


    End Sub

End Class
