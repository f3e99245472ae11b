' Shows a rationing table for the current ration across five live weights centred on a reference
' weight, so the user can see how each product's quantity changes with the animal's weight. Init
' loads the defaults from the ration, and the OK button checks the inputs. The OK button then
' sends the work to one of two display paths, chosen by PUBLICATION_CDC_NOV_2018: a table built by
' TableauRationnement, or the older in-page calculation through GestionCalcul. A successful
' calculation locks the input grid and shows the print buttons. Close first returns to input mode
' and only closes the window on a second press. Print and graph reuse the shared fields (tableau,
' listeTitres, QteColonnes) set by the last display.
Imports System.Linq
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Rationnement
    Inherits System.Windows.Controls.Page

    Private rationEnCours As Ration
    Private ParentPage As CalculRation
    ''' <summary>
    ''' Reference live weight read from the ration's production criteria; the older path uses it to
    ''' keep the ration's own quantities (ratio 1) for the column whose weight matches it exactly.
    ''' </summary>
    Private POIDS_REFERENCE_ENGRAISSEMENT As Integer
    ''' <summary>
    ''' Default amount per mix, used only to fill the input box; the calculations read the text box
    ''' instead.
    ''' </summary>
    Private Melange As Integer
    Private PasRationnement As Integer
    ''' <summary>
    ''' Column count handed to the print routine; each display path recomputes it before printing.
    ''' </summary>
    Private QteColonnes As Integer
    ''' <summary>
    ''' Header texts for the printed columns, one per weight that came out positive.
    ''' </summary>
    Private listeTitres As List(Of String)
    ''' <summary>
    ''' Table built by the newer path and reused by the graph window.
    ''' </summary>
    Private tableau As TableauRationnement

    ''' <summary>
    ''' Translates the page's texts and sets up the button band with its close button before Init is
    ''' called.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le Concepteur.
        InitializeComponent()

        ' Ajoutez les initialisations après l'appel InitializeComponent().
        TraduireForm(Me)
        ucBandeauButtons.InitFermer()

    End Sub

    ''' <summary>
    ''' Must be called after construction and before any button is used, since every handler reads
    ''' rationEnCours. It hides both result grids and the print buttons so the page starts in input
    ''' mode.
    ''' </summary>
    Public Sub Init(ByVal page As CalculRation, ByVal ration As Ration)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Me.ParentPage = page
        Me.rationEnCours = ration

        dgComposition.Visibility = Windows.Visibility.Hidden
        ucBandeauButtons.CacherBtnImprimer()
        ucBandeauButtons.CacherBtnModeleImpression()
        dgComposition2019.Visibility = Windows.Visibility.Hidden

        ' CInt rounds the weight to a whole number, so only a weight shown in that whole form can
        ' match a column weight exactly.
        Me.POIDS_REFERENCE_ENGRAISSEMENT = CInt(rationEnCours.CriteresViewModel.criteresProduction.PV)
        txtPoids.Text = POIDS_REFERENCE_ENGRAISSEMENT
        Me.Melange = 1000
        txtQuantiteMelange.Text = Melange

        ' The default step comes from the production type of the ration, looked up by its code.
        PasRationnement = CInt(ProductionViewModel.GetElementByCode(rationEnCours.Code_production).Pas_rationnement)
        txtPas.Text = PasRationnement

    End Sub


    Private Sub BtnOKClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Val returns 0 for text that is empty or not numeric, so such input fails these range
        ' checks. The step must be between 5 and 100, and the mix between 0 (excluded) and 5000.
        If (Val(txtPoids.Text) = 0) Then
            MsgBox(Traduire("Veuillez choisir un poids de référence !"))
        ElseIf ((Val(txtPas.Text) < 5) Or (Val(txtPas.Text) > 100)) Then
            MsgBox(Traduire("Le pas doit être compris entre 5 et 100 !"))
        ElseIf ((Val(txtQuantiteMelange.Text) <= 0) Or Val(txtQuantiteMelange.Text) > 5000) Then
            MsgBox(Traduire("La quantité par mélange doit être comprise entre 1 et 5000 !"))
        Else
            ' The global flag chooses the calculation model; only one of the two grids is ever
            ' filled per run.
            If PUBLICATION_CDC_NOV_2018 = True Then
                AfficherBilanRationnement2019()
            Else
                AfficherBilanRationnement()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the columns of dgComposition2019 from the lines of a new TableauRationnement, then
    ''' shows its ListeBilan only if CalculerRationnement succeeds.
    ''' </summary>
    Private Sub AfficherBilanRationnement2019()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim i As Integer
        Dim Poids_min, pas, Quantite_Melange As Integer

        Dim Somme_Total_Melange_MS_Entree As Single = 0
        Dim TEMP_Total_Melange_MS As Single = 0
        Dim Somme_MS_Colonne(5), Somme_MB_Colonne(5) As Single
        Dim pourcentage_MS(2, 5) As Single
        Dim pourcentage_MS_total(5) As Single
        Dim qte_produit As Integer = 0
        Dim colonneMS(10), colonnePF(10) As Single?
        Dim POIDS_RATIONNEMENT As Integer
        Dim ratio_rationnement_melange As Single
        Dim titre_colonne As Single
        Dim qte_MB_colonne As Single

        Dim listeBilanRationnement As New List(Of BilanRationnement)

        QteColonnes = 7

        ' J'ai besoin de cette liste pour le graphique : on pourrait l'éliminer si je trouve un meilleur design

        listeTitres = New List(Of String)

        Poids_min = Val(txtPoids.Text)
        pas = Val(txtPas.Text)

        ' The five weights run from two steps below the entered weight to two steps above it. For
        ' example, weight 100 and step 10 give 80, 90, 100, 110 and 120. Weights of 0 or below get
        ' no title and their column is hidden.
        For i = 1 To 5
            POIDS_RATIONNEMENT = Poids_min + (i - 3) * pas
            If POIDS_RATIONNEMENT > 0 Then
                dgComposition.Columns(i + 1).Header = CType(Poids_min + (i - 3) * pas, String) + " kgPV"
                listeTitres.Add(CType(Poids_min + (i - 3) * pas, String) + " kgPV")
                dgComposition.Columns(i + 1).Visibility = Windows.Visibility.Visible
            Else
                dgComposition.Columns(i + 1).Visibility = Windows.Visibility.Hidden
                QteColonnes = QteColonnes - 1
            End If
        Next

        tableau = New TableauRationnement(rationEnCours)
        ' Overrides the count from the loop above with the number of table lines plus the two
        ' fixed leading columns.
        QteColonnes = tableau.ListeLignes.Count + 2
        Dim MaColonne As System.Windows.Controls.DataGridTextColumn

        ' Each pass removes index 2, so after Count-2 passes only the first two fixed columns
        ' remain. This clears the columns added by an earlier run before new ones are added.
        For i = 2 To dgComposition2019.Columns.Count - 1
            dgComposition2019.Columns.RemoveAt(2)
        Next

        i = 1
        For Each ligne As LigneRationnement In tableau.ListeLignes
            titre_colonne = ligne.Poids

            MaColonne = New DataGridTextColumn
            MaColonne.Header = CType(ligne.Poids, String) + " " + Traduire("kgPV")

            ' The column for the n-th line binds to property Valeur n of each bilan row, so the
            ' order of ListeLignes decides which value lands under which weight header.
            Dim MonBinding As New System.Windows.Data.Binding("Valeur" & CType(i, String))  'Valeur1
            MonBinding.Converter = New NumberConverter
            MaColonne.Binding = MonBinding
            MaColonne.Width = "80"

            Me.dgComposition2019.Columns.Add(MaColonne)
            i = i + 1

        Next

        If tableau.CalculerRationnement Then
            dgComposition2019.Visibility = Windows.Visibility.Visible
            Me.ucBandeauButtons.AfficherBtnImprimer()
            If PUBLICATION_CDC_NOV_2018 = True Then
                Me.ucBandeauButtons.AfficherBtnModeleImpression()
            Else
                ucBandeauButtons.CacherBtnModeleImpression()

            End If

            ' Disables the inputs while results are shown; BtnFermerClick enables them again.
            grdChoix.IsEnabled = False
        Else
            dgComposition2019.Visibility = Windows.Visibility.Hidden
            Me.ucBandeauButtons.CacherBtnImprimer()
            ucBandeauButtons.CacherBtnModeleImpression()

            grdChoix.IsEnabled = True
            Exit Sub
        End If

        ' ItemsSource is set only on success; the failure branch returns first and leaves the
        ' previous source in place.
        dgComposition2019.ItemsSource = tableau.ListeBilan

    End Sub


    ''' <summary>
    ''' Older path: GestionCalcul computes the totals and per-column ratios. The rows are then built
    ''' here, one per product, followed by a Total MB row and a Total MS row.
    ''' </summary>
    Private Sub AfficherBilanRationnement()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim i As Integer
        Dim Poids_min, pas, Quantite_Melange As Integer

        Dim Quantite_Melange_MS, Quantite_Melange_MS_Entree As Single
        Dim Somme_Total_Melange_MS_Entree As Single = 0
        Dim TEMP_Total_Melange_MS As Single = 0
        Dim Somme_MS_Colonne(5), Somme_MB_Colonne(5) As Single
        Dim pourcentage_MS(2, 5) As Single
        Dim pourcentage_MS_total(5) As Single
        Dim qte_produit As Integer = 0
        Dim colonneMS(10), colonnePF(10) As Single?
        Dim POIDS_RATIONNEMENT As Integer
        Dim ratio_rationnement_melange As Single
        Dim titre_colonne As Single
        Dim qte_MB_colonne As Single

        Dim listeBilanRationnement As New List(Of BilanRationnement)

        QteColonnes = 7

        ' J'ai besoin de cette variable pour le graphique : on pourrait l'éliminer si je trouve un meilleur design

        listeTitres = New List(Of String)

        Poids_min = Val(txtPoids.Text)
        pas = Val(txtPas.Text)
        Quantite_Melange = Val(txtQuantiteMelange.Text)

        For i = 1 To 5
            POIDS_RATIONNEMENT = Poids_min + (i - 3) * pas
            If POIDS_RATIONNEMENT > 0 Then
                dgComposition.Columns(i + 1).Header = CType(Poids_min + (i - 3) * pas, String) + " kgPV"
                listeTitres.Add(CType(Poids_min + (i - 3) * pas, String) + " kgPV")
                dgComposition.Columns(i + 1).Visibility = Windows.Visibility.Visible
            Else
                dgComposition.Columns(i + 1).Visibility = Windows.Visibility.Hidden
                QteColonnes = QteColonnes - 1
            End If
        Next

        Dim MSTotalColonne(5) As Single
        Dim kgMBTotal, totalMS As Single
        Dim QuantiteTotaleMelangeMS As Single


        ' Un bilan de rationnement :

        If GestionCalcul.CalculBilanRationnementLinaire(rationEnCours, Poids_min, pas, Quantite_Melange, kgMBTotal, totalMS, MSTotalColonne) Then
            dgComposition.Visibility = Windows.Visibility.Visible
            Me.ucBandeauButtons.AfficherBtnImprimer()
            If PUBLICATION_CDC_NOV_2018 = True Then
                Me.ucBandeauButtons.AfficherBtnModeleImpression()
            Else
                ucBandeauButtons.CacherBtnModeleImpression()

            End If

            grdChoix.IsEnabled = False
        Else
            dgComposition.Visibility = Windows.Visibility.Hidden
            Me.ucBandeauButtons.CacherBtnImprimer()
            ucBandeauButtons.CacherBtnModeleImpression()

            grdChoix.IsEnabled = True
            Exit Sub
        End If

        qte_produit = 0

        For Each produit In rationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee

            ' Products with calculation step 7 are left out of the table and of both totals.
            If produit.Code_etape_calcul <> 7 Then ' on zappe les produits du mélange liquide

                Select Case produit.ProduitX.Code_categorie
                    Case 1, 2, 6, 7 ' aliments et correcteurs
                        qte_produit = qte_produit + 1
                End Select
                ' Scales the product's raw quantity to one mix. For example, Quantite_MB 2, a 1000
                ' mix and totalMS 20 give 2 × 1000 / 20 = 100.
                Dim bilan_produit As New BilanRationnement With {.Nom = produit.ProduitX.Nom, .QuantiteMelange = Val(produit.Quantite_MB) * Quantite_Melange / totalMS}

                For j = 1 To 5
                    POIDS_RATIONNEMENT = Poids_min + (j - 3) * pas
                    ratio_rationnement_melange = 1.0#
                    ' The column whose weight equals the reference weight keeps the ration's own
                    ' quantities. The other columns use the ratio computed for that column; for
                    ' example, ratio 1.1 turns 2 kg into 2.2 kg.
                    If POIDS_RATIONNEMENT = POIDS_REFERENCE_ENGRAISSEMENT Then
                        ratio_rationnement_melange = 1.0#
                    Else
                        ratio_rationnement_melange = MSTotalColonne(j)
                    End If
                    qte_MB_colonne = ratio_rationnement_melange * Val(produit.Quantite_MB)
                    ' On peut également tester avec la valeur 'produit brut'.

                    colonneMS(j) = Val(colonneMS(j)) + ratio_rationnement_melange * Val(produit.Quantite_MS)
                    ' Both running sums hold one value per weight across all included products;
                    ' they feed the two total rows added after the loop.
                    colonnePF(j) = Val(colonnePF(j)) + qte_MB_colonne


                    Select Case j
                        Case 1
                            bilan_produit.Valeur1 = CType(qte_MB_colonne, Single?)
                        Case 2
                            bilan_produit.Valeur2 = CType(qte_MB_colonne, Single?)
                        Case 3
                            bilan_produit.Valeur3 = CType(qte_MB_colonne, Single?)
                        Case 4
                            bilan_produit.Valeur4 = CType(qte_MB_colonne, Single?)
                        Case 5
                            bilan_produit.Valeur5 = CType(qte_MB_colonne, Single?)
                    End Select
                Next

                listeBilanRationnement.Add(bilan_produit)
            End If

        Next

        ' Ajout de la ration sous forme de produit

        Dim produit_ration As New BilanRationnement With {.Nom = Traduire("Total MB")}

        For i = 1 To 5
            Select Case i
                Case 1
                    produit_ration.Valeur1 = CType(colonnePF(i), Single?)
                Case 2
                    produit_ration.Valeur2 = CType(colonnePF(i), Single?)
                Case 3
                    produit_ration.Valeur3 = CType(colonnePF(i), Single?)
                Case 4
                    produit_ration.Valeur4 = CType(colonnePF(i), Single?)
                Case 5
                    produit_ration.Valeur5 = CType(colonnePF(i), Single?)
            End Select
        Next

        ' The MB total row shows the full mix amount in its mix column, while its weight columns
        ' hold the summed quantities.
        produit_ration.QuantiteMelange = Quantite_Melange

        listeBilanRationnement.Add(produit_ration)

        ' Ratio of total raw quantity to total dry matter from the calculation. For example, 22 /
        ' 20 = 1.1, so a 1000 mix shows 1100 on the MS row.
        Quantite_Melange_MS_Entree = kgMBTotal / totalMS

        Dim produit_rationMS As New BilanRationnement With {.Nom = Traduire("Total MS")}

        For i = 1 To 5
            Select Case i
                Case 1
                    produit_rationMS.Valeur1 = CType(colonneMS(i), Single?)
                Case 2
                    produit_rationMS.Valeur2 = CType(colonneMS(i), Single?)
                Case 3
                    produit_rationMS.Valeur3 = CType(colonneMS(i), Single?)
                Case 4
                    produit_rationMS.Valeur4 = CType(colonneMS(i), Single?)
                Case 5
                    produit_rationMS.Valeur5 = CType(colonneMS(i), Single?)
            End Select
        Next

        produit_rationMS.QuantiteMelange = Quantite_Melange * Quantite_Melange_MS_Entree
        listeBilanRationnement.Add(produit_rationMS)

        ' The rows are shown in the order they were added: products first, then Total MB, then
        ' Total MS.
        dgComposition.ItemsSource = listeBilanRationnement

    End Sub

    ''' <summary>
    ''' Acts as a two-step close. While results are visible it returns to the input state and hides
    ''' the print buttons; otherwise it closes the hosting window. That cast needs the page to be
    ''' the window's direct content.
    ''' </summary>
    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If dgComposition.Visibility = Windows.Visibility.Visible Or dgComposition2019.Visibility = Windows.Visibility.Visible Then
            grdChoix.IsEnabled = True
            dgComposition.Visibility = Windows.Visibility.Hidden
            Me.ucBandeauButtons.CacherBtnImprimer()
            ucBandeauButtons.CacherBtnModeleImpression()
            dgComposition2019.Visibility = Windows.Visibility.Hidden
        Else
            Dim MaFenetre As Window = Me.Parent
            MaFenetre.Close()
        End If
    End Sub

    Private Sub BtnImprimerListeClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        ' Chooses the grid source by the same flag that chose the display path. The newer source
        ' is cast to BilanRationnementCollection and copied into a list, so the print routine gets
        ' a list in either case.
        ImprimerRationnement(If(PUBLICATION_CDC_NOV_2018, CType(dgComposition2019.ItemsSource, BilanRationnementCollection).ToList(), dgComposition.ItemsSource), Val(txtPoids.Text), QteColonnes, listeTitres)
    End Sub

    ''' <summary>
    ''' Opens the graph in a modal window owned by the main window. It passes the lines of tableau,
    ''' which is built only by AfficherBilanRationnement2019.
    ''' </summary>
    Private Sub BtnGraphiqueClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModeleImpressionClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim g As New GraphiquePlanRationnement
        Dim w As New WindowVide With {.Owner = MyMainWindow, .Content = g}
        g.Init(Me, Me.rationEnCours, tableau.ListeLignes)
        w.ShowDialog()

    End Sub
End Class
