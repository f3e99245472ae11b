' Lets the user pick which products of the ration's current step go into a mixture, computes the
' mixture's nutrient values and price per kg, and then saves or prints the mixture as a product.
' Init stores the ration and loads categories, products and nutrients in that order, because the
' nutrient computation reads the product grid and ends by applying the category filter. Each
' change to a product checkbox reruns ChargerListeNutriments, which rebuilds dgAnalyse and the two
' price boxes, while changing the category only toggles row visibility. The save and print buttons
' share the same validation and the same product and composition builders, but only saving writes
' to db, in several successive SubmitChanges steps.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

''' <summary>
''' Page de calcul de la composition d'une alimentation
''' </summary>
''' <remarks></remarks>
Public Class ExtractionMelange

    ''' <summary>
    ''' Set by Init; every computation reads its EtapeEnCours product list, ListeNutrimentsEnCours,
    ''' Code_calcul and Code_eleveur, so Init must run before any handler uses the grids.
    ''' </summary>
    Dim RationEnCours As Ration

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez les initialisations à effectuer après l'appel InitializeComponent().
        TraduireForm(Me)
        ' The banner shows validate and close buttons plus a print button; their clicks arrive in
        ' BtnValiderClick, BtnFermerClick and ucBandeauButtons_BtnImprimerClick below.
        ucBandeauButtons.InitValiderFermer()
        ucBandeauButtons.AfficherBtnImprimer()

    End Sub

    ''' <summary>
    ''' Initialisation de la page
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Init(newRation As Ration)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Stored before the lists are loaded, since both product and nutrient loading query it.
        RationEnCours = newRation

        ' Order matters: ChargerListeNutriments reads dgComposition.ItemsSource filled by
        ' ChargerListeProduits, and its final RafraichitListeNutriments reads the category combo
        ' filled here.
        ChargerListeCategories()
        ChargerListeProduits()
        ChargerListeNutriments()
    End Sub

    ''' <summary>
    ''' charge la liste des categories
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeCategories()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' Clearing ItemsSource first makes the combo rebind even when the same list instance
            ' comes back.
            Me.cboCategorie.ItemsSource = Nothing
            Me.cboCategorie.ItemsSource = CategorieViewModel.GetListeElements(True)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' charge la liste des produits
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeProduits()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            Me.dgComposition.ItemsSource = Nothing

            ' Liste is a deferred LINQ query ordered by product name; the loop below, the grid and
            ' every later loop over dgComposition.ItemsSource enumerate it again over
            ' ListeProduitCumulee.
            Dim Liste = From prod In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee _
                        Select prod _
                        Order By prod.ProduitX.Nom

            'Par défaut tous les produits sont cochés à l'ouverture de la fenetre
            For Each prodCalc In Liste
                ' Every product starts checked, so the first composition uses all products;
                ' chkSelectAll is not touched here.
                prodCalc.Etat.EstSelectionne = True
            Next

            Me.dgComposition.ItemsSource = Liste

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' retourne la listes des nutriments en fct des produits selectionnes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeNutriments()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try

            ' Qms and Qmb are the totals of Quantite_MS and Quantite_MB over the checked products;
            ' they are the denominators of every weighted average and price share below.
            Dim Qms As Single = 0
            Dim Qmb As Single = 0
            Dim ListeProduit As List(Of ProduitCalcul)
            Dim ListeAnalyse As New List(Of NutrimentCalcul)
            Dim ListeProduitFiltree As New List(Of Nutriment)
            Dim ListeOK As New List(Of NutrimentCalcul)

            Dim Prix_Mb As Single = 0
            Dim SommePrix As Single = 0

            ' Only checked rows take part; unchecked products are ignored by the nutrient, price
            ' and quantity computations.
            ListeProduit = (From item As ProduitCalcul In Me.dgComposition.ItemsSource _
                            Where item.Etat.EstSelectionne).ToList()

            'on synchronise la liste des nutriments en fonction des produits sélectionnés
            For Each prodCalc As ProduitCalcul In ListeProduit

                With prodCalc

                    ' The first product seeds the list and each later one intersects it, so the
                    ' result is the nutrients shared by all checked products, e.g. {1,2,3} and
                    ' {1,3,4} give {1,3}; Intersect compares Nutriment objects with their default
                    ' equality.
                    If IsNothing(ListeProduitFiltree) OrElse ListeProduitFiltree.Count = 0 Then
                        ListeProduitFiltree = (From nutr In RationEnCours.ListeNutrimentsEnCours _
                                     Where nutr.Code_produit = .Code_produit _
                                     Select nutr.NutrimentX).ToList()
                    Else
                        Dim ListeTmp = (From nutr In RationEnCours.ListeNutrimentsEnCours _
                                   Where nutr.Code_produit = .Code_produit _
                                   Select nutr.NutrimentX).ToList()

                        If Not IsNothing(ListeTmp) AndAlso ListeTmp.Count > 0 Then
                            ListeProduitFiltree = ListeProduitFiltree.Intersect(ListeTmp).ToList()
                        Else
                            ListeProduitFiltree = New List(Of Nutriment)
                            ' A checked product without any nutrient row leaves no common
                            ' nutrient, so the analysis grid ends up empty.
                            Exit For
                        End If
                    End If

                    ' Keeps the product's own nutrient rows on the ProduitCalcul object.
                    .ListeNutrimentsProduit = (From nutr In RationEnCours.ListeNutrimentsEnCours _
                                               Where nutr.Code_produit = .Code_produit _
                                               Select nutr).ToList()
                End With
            Next

            'calcul du cumul de ms et de mb
            For Each prodCalc As ProduitCalcul In ListeProduit
                ' Quantities are refreshed before summing; Val turns each quantity into a number
                ' for the totals.
                prodCalc.RafraichitQuantiteMSMB()
                If Not IsNothing(prodCalc.Quantite_MS) And Not IsNothing(prodCalc.Quantite_MB) Then
                    Qms += Val(prodCalc.Quantite_MS)
                    Qmb += Val(prodCalc.Quantite_MB)
                End If
            Next

            ' With no MS quantity there is nothing to weight by: both prices show zero, the
            ' analysis grid gets an empty list and the method returns before any division by Qms.
            If Qms = 0 Then
                Me.txtPrixMS.Text = Format(0, "##0.00")
                Me.txtPrixMB.Text = Format(0, "##0.00")

                ListeOK = New List(Of NutrimentCalcul)
                Me.dgAnalyse.ItemsSource = ListeOK
                Exit Sub
            End If

            'on ajoute dans la liste d'analyse la liste des nutriments restants
            For Each nutr In ListeProduitFiltree
                ' One analysis row per shared nutrient, with Valeur starting at 0 so the loop
                ' below can accumulate each product's weighted share into it.
                Dim new_nutr = New NutrimentCalcul With {.Code_calcul = RationEnCours.Code_calcul, _
                           .Code_nutriment = nutr.Code_nutriment, _
                           .Code_user = CODE_TECHNICIEN_BASE, _
                           .Code_region_user = CODE_REGION_BASE, _
                           .Valeur = 0, _
                           .NutrimentX = nutr}
                ListeAnalyse.Add(new_nutr)
            Next

            'on calcule la valeur theorique des composants
            'on fait le total : val * (qtems/ms reel)

            For Each prodCalc In ListeProduit
                With prodCalc

                    ' Each product adds Valeur * Qte / Qtetot to each nutrient. Code 1 uses the
                    ' stored Valeur weighted by Quantite_MB over Qmb; the others use ValeurMS
                    ' weighted by Quantite_MS over Qms. Example: ValeurMS 10 and 20 with
                    ' Quantite_MS 30 and 70 (Qms 100) give 10*30/100 + 20*70/100 = 3 + 14 = 17.
                    For Each nutr In ListeAnalyse

                        Dim Valeur As Single = 0
                        Dim Qte As Single = 0
                        Dim Qtetot As Single

                        'si Ms, on calcule avec la valeur saisie en ms
                        If nutr.Code_nutriment = 1 Then
                            ' SingleOrDefault throws if a product holds two rows for the same
                            ' nutrient; that exception reaches the outer Catch and stops the whole
                            ' refresh.
                            Valeur = Val((From prod1 In RationEnCours.ListeNutrimentsEnCours _
                                  Where prod1.Code_produit = .Code_produit _
                                  And prod1.Code_nutriment = nutr.Code_nutriment _
                                  Select ValeurProd = prod1.Valeur).SingleOrDefault())
                        Else
                            'sinon avec la valeur en ms
                            Dim nutrRation As NutrimentsRationEnCours
                            nutrRation = (From prod1 In RationEnCours.ListeNutrimentsEnCours _
                                  Where prod1.Code_produit = .Code_produit _
                                  And prod1.Code_nutriment = nutr.Code_nutriment _
                                  Select prod1).SingleOrDefault()

                            ' A product lacking this nutrient marks the row Correct = False and
                            ' adds 0 for that product.
                            If IsNothing(nutrRation) Then
                                nutr.Correct = False
                            Else
                                Valeur = nutrRation.ValeurMS
                            End If
                        End If

                        'Si Ms, on calcule avec l'element MB
                        If nutr.Code_nutriment = 1 Then
                            If Not IsNothing(.Quantite_MB) Then
                                Qte = .Quantite_MB

                            End If
                            ' Code 1 is the only nutrient weighted by the MB quantities.
                            Qtetot = Qmb
                        Else
                            If Not IsNothing(.Quantite_MS) Then
                                Qte = .Quantite_MS
                            End If
                            Qtetot = Qms
                        End If

                        nutr.Valeur += Valeur * Qte / Qtetot

                    Next
                End With
            Next

            'on calcule les valeurs mb à partir de la table NutrimentRation
            Dim Ms = (From nutr In ListeAnalyse _
                      Where nutr.Code_nutriment = 1 _
                      Select nutr).SingleOrDefault()

            ' Ms is the analysis row with code 1, if any. Other rows get ValeurMB = Valeur *
            ' Ms.Valeur / 100, e.g. 17 with Ms.Valeur 40 gives 6.8; the code 1 row itself, and
            ' every row when Ms is missing or zero, copies Valeur unchanged.
            For Each nutr In ListeAnalyse
                If Not nutr.Code_nutriment = 1 And Not IsNothing(Ms) AndAlso Not Ms.Valeur = 0 Then 'Matiere seche
                    nutr.ValeurMB = nutr.Valeur * Ms.Valeur / 100
                Else
                    nutr.ValeurMB = nutr.Valeur
                End If
            Next

            ' ON CALCULE LE PRIX en prenant le coeff correcteur de la nouvelle lignee
            'Hypothese: on fait le prorata des compositions apportées par chaque élément par rapport au total poids (ittch préconise un modele non lineaire)
            'on divise par 100 comme ms = 100% de matiere (poids total)

            For Each prodCalc In ListeProduit
                With prodCalc

                    ' Products with a zero Quantite_MB add nothing to the price.
                    If .Quantite_MB <> 0 Then

                        Dim Prix As Single
                        Dim PrixMS As Boolean

                        ' The price comes from ProduitCalculInfoX when it has one, otherwise from
                        ' the base product; an override price without its own Prix_ms flag is
                        ' taken as a price per kg MS.
                        If IsNothing(prodCalc.ProduitCalculInfoX.Prix_kg) = True Then
                            Prix = Val(.ProduitX.Prix_kg)
                            PrixMS = .ProduitX.Prix_ms
                        Else
                            Prix = Val(.ProduitCalculInfoX.Prix_kg)
                            If Not IsNothing(.ProduitCalculInfoX.Prix_ms) Then
                                PrixMS = .ProduitCalculInfoX.Prix_ms
                            Else
                                PrixMS = True
                            End If
                        End If

                        ' Both branches divide by Qms: a per-kg-MS price is weighted by
                        ' Quantite_MS and a per-kg-MB price by Quantite_MB. Example: price 0.20
                        ' with Quantite_MS 30 and Qms 100 adds 0.06 to SommePrix.
                        If Qms <> 0 Then

                            If PrixMS Then
                                'prix en kg_ms
                                SommePrix += Val(Prix) * Val(.Quantite_MS) / Qms
                            Else
                                'prix en kg_mb
                                SommePrix += Val(Prix) * Val(.Quantite_MB) / Qms
                            End If
                        End If

                    End If
                End With
            Next


            'On multiplie par le poids total du mélange en MS*100
            If Not IsNothing(Ms) Then
                'prix en kg_ms
                Prix_Mb = SommePrix * Ms.Valeur / 100
            Else
                ' With a code 1 row the MB price is SommePrix * Ms.Valeur / 100 (0.25 with
                ' Ms.Valeur 40 gives 0.1); without one, the ratio Qms / Qmb is used, e.g. 0.25 *
                ' (40 / 100) / 100 = 0.001.
                If Qmb <> 0 Then
                    Prix_Mb = SommePrix * (Qms / Qmb) / 100
                Else
                    Prix_Mb = 0
                End If
            End If

            ' Prices show three decimals here, against two in the zero-quantity case above.
            Me.txtPrixMS.Text = Format(Val(SommePrix), "##0.000")
            Me.txtPrixMB.Text = Format(Val(Prix_Mb), "##0.000")


            ' The grid gets a concrete list in display order; RafraichitListeNutriments,
            ' CreerListeNutriments and the selection handler all iterate this same list.
            ListeOK = ListeAnalyse
            Me.dgAnalyse.ItemsSource = (From emp In ListeOK _
                                       Order By emp.NutrimentX.Ordre_affichage).ToList()

            'on sélectionne les catégories de nutriments à afficher
            RafraichitListeNutriments()

        Catch ex As Exception
            ' Any failure, including a duplicate nutrient row, is reported here and leaves the
            ' grids and price boxes as they stood when it happened.
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Pas d'edition dans le datagrid produit
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgCompositionBeginningEdit(ByVal sender As Object, ByVal e As DataGridBeginningEditEventArgs) Handles dgComposition.BeginningEdit
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Pas d'édition sur la colonne de sélection
        If IsEquals(e.Column, chkColumn) Then
            ' The checkbox column never enters edit mode; other columns are left to the grid's own
            ' rules.
            e.Cancel = True
            Return
        End If
    End Sub

    ''' <summary>
    ''' Changement de la selection d'un produit
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ChoisirCheck(sender As Object, e As System.Windows.RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' chkSelectAll is shown checked only if no row is unchecked; it is set True first and
        ' cleared at the first unchecked row.
        Me.chkSelectAll.IsChecked = True

        For Each selection As ProduitCalcul In Me.dgComposition.ItemsSource
            If Not selection.Etat.EstSelectionne Then
                Me.chkSelectAll.IsChecked = False
                Exit For
            End If
        Next

        'et on rafraichit la liste des nutriments
        ChargerListeNutriments()
    End Sub

    ''' <summary>
    ''' tout selectionner
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SelectAll(sender As Object, e As System.Windows.RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' IsChecked is a nullable Boolean; when it is Nothing the If is false, so the Else branch
        ' unchecks every product.
        If Me.chkSelectAll.IsChecked Then
            For Each prodCalc As ProduitCalcul In Me.dgComposition.ItemsSource
                prodCalc.Etat.EstSelectionne = True
            Next
        Else
            For Each prodCalc As ProduitCalcul In Me.dgComposition.ItemsSource
                prodCalc.Etat.EstSelectionne = False
            Next
        End If

        ' Rebuilds the analysis from the new selection.
        ChargerListeNutriments()
    End Sub

    Private Sub CboCategorieSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCategorie.SelectionChanged
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Only row visibility changes; values are not recomputed.
        RafraichitListeNutriments()
    End Sub

    ''' <summary>
    ''' Shows all rows when no category is selected or when category code 0 is selected; otherwise
    ''' shows only the nutrients that the repository lists for the chosen category and collapses the
    ''' rest.
    ''' </summary>
    Private Sub RafraichitListeNutriments()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If Not IsNothing(Me.cboCategorie.SelectedItem) Then

            Dim categorieChoisie = CType(Me.cboCategorie.SelectedItem, Categorie)
            ' Only the nutrient codes are kept, for the Contains test on each analysis row.
            Dim ListeCode As List(Of Integer) = (From source In NutrimentCategorieRepository.GetListeElementsByCategorie(categorieChoisie.Code_categorie, False) _
                                                         Select source.Code_nutriment).ToList()

            'on affiche ou non les nutriments selon la catégorie sélectionnée
            If Not IsNothing(ListeCode) Then
                For Each nutr As NutrimentCalcul In Me.dgAnalyse.ItemsSource
                    If ListeCode.Contains(nutr.Code_nutriment) Or categorieChoisie.Code_categorie = 0 Then
                        nutr.Etat.Visible = Visibility.Visible
                    Else
                        nutr.Etat.Visible = Visibility.Collapsed
                    End If
                Next
            Else
                For Each nutr As NutrimentCalcul In Me.dgAnalyse.ItemsSource
                    nutr.Etat.Visible = Visibility.Collapsed
                Next
            End If
        Else
            For Each nutr As NutrimentCalcul In Me.dgAnalyse.ItemsSource
                nutr.Etat.Visible = Visibility.Visible
            Next
        End If

        ' Forces the grid to lay out again once the Visible flags have changed.
        Me.dgAnalyse.UpdateLayout()

    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        'on ferme la page
        Dim parentWindow As Window = CType(Me.Parent, Window)
        ' The page must be the direct content of a Window; any other parent makes the CType throw.
        parentWindow.Close()
    End Sub

    Private Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Becomes True only when the user agrees to replace an existing product of the same name.
        Dim Maj As Boolean = False

        If Not ValiderCreation() Then
            Exit Sub
        End If

        ' A non-empty result is taken as the code of an existing product with this name and is
        ' parsed as an Integer below.
        Dim CodeExistant As String = RenvoieCode(Me.txtNom.Text, "PRODUIT", "", "", False, True)

        If Not CodeExistant = "" Then
            Dim poPrdt = ProduitViewModel.GetElementByCode(Integer.Parse(CodeExistant), -1, -1)

            ' A regional product can never be replaced; for any other product, answering No ends
            ' the save.
            If Not IsNothing(poPrdt) AndAlso poPrdt.Regional = True Then
                MsgBox(Traduire("Impossible de continuer !"))
                Exit Sub
            ElseIf MsgBox(Traduire("Ce produit existe déja, voulez-vous le remplacer ?"), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then
                Maj = True
            Else
                MsgBox(Traduire("Vous ne pouvez donner ce nom à votre mélange car c'est un nom réservé par un produit éleveur issu d'un produit client !"))
                Exit Sub
            End If
        End If

        Try

            'on crée le produit
            Dim nouveauProduit As Produit = CreerProduit(Maj, CodeExistant)

            ' A new product needs a second confirmation and is queued for insert only when it is
            ' given; the product loaded for a replacement is not inserted again.
            If Maj = False Then
                'lorsqu'on créé un nouveau produit, on demande confirmation
                If MsgBox(Traduire("Le produit ") & Me.txtNom.Text & Traduire(" va être créé, voulez-vous continuer ?"), _
                          MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.No Then
                    Exit Sub
                Else
                    db.Produit.InsertOnSubmit(nouveauProduit)
                End If
            End If

            ' The product is written first; then its existing NutrimentProduit rows for the same
            ' product, user and region are deleted and submitted, so a replacement keeps none of
            ' the old composition.
            db.SubmitChanges()

            'dans le cas d'une mise à jour du produit, on purge la table nutriment_produit
            db.NutrimentProduit.DeleteAllOnSubmit(db.NutrimentProduit.Where(Function(np) np.Code_produit = nouveauProduit.Code_produit _
                                                                                And np.Code_user = nouveauProduit.Code_user _
                                                                                And np.Code_region_user = nouveauProduit.Code_region_user))
            'on valide les changements dans la table  NutrimentProduit
            db.SubmitChanges()


            'on crée ou met a jour la composition
            Dim ListeNutrimentProduit As List(Of NutrimentProduit) = CreerListeNutriments(nouveauProduit)

            ' One row per analysis line, hidden rows included, all written by the single
            ' SubmitChanges that follows.
            For Each np In ListeNutrimentProduit
                'on sauvegarde dans la base
                db.NutrimentProduit.InsertOnSubmit(np)
            Next
            db.SubmitChanges()

            'on met à jour la date d'utilisation
            Try

                ' Only checked products get the new last-use date. If this step fails, the error
                ' is shown but the product and composition already submitted stay, and the success
                ' message below still appears.
                For Each prod As ProduitCalcul In Me.dgComposition.ItemsSource
                    If prod.Etat.EstSelectionne Then
                        prod.ProduitX.Date_derniere_utilisation = Date.Now
                    End If
                Next

                db.SubmitChanges()

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                DiscardInsertsAndDeletes()
                DiscardUpdates()
            End Try


            If Maj = True Then
                MsgBox(Traduire("Produit mis à jour !"))
            Else
                MsgBox(Traduire("Produit créé !"))
            End If

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' The Discard calls run after the error is shown; the SubmitChanges calls that had
            ' already succeeded in this method were committed separately before this point.
            DiscardInsertsAndDeletes()
            DiscardUpdates()
        End Try
    End Sub

    ''' <summary>
    ''' verifie si les champs obligatoires sont remplis
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValiderCreation() As Boolean
        ' Shared by save and print: name, category and at least two checked products are required.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        'on met en capitales sans accents
        Me.txtNom.Text = Trim(UCase(SansAccents(Me.txtNom.Text)))

        ' The check runs on the normalized text, so a name made only of spaces is refused.
        If txtNom.Text = "" Then
            MsgBox(Traduire("Vous devez indiquer le nom de ce produit !"))
            Return False
        End If

        If IsNothing(Me.cboCategorie.SelectedItem) Then
            MsgBox(Traduire("Vous devez indiquer la catégorie de ce produit !"))
            Return False
        End If

        ' Counts checked rows; e.g. one checked product out of five fails the check.
        Dim NbProd = Me.dgComposition.ItemsSource.Cast(Of ProduitCalcul)().Count(Function(item) item.Etat.EstSelectionne)

        If NbProd < 2 Then
            MsgBox(Traduire("Vous devez sélectionner au moins deux composants pour créer un produit !"))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' cree la composition du produit
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CreerListeNutriments(ByVal produitEnCours As Produit) As List(Of NutrimentProduit)
        ' Builds one NutrimentProduit per analysis row, visible or not. Categories 3, 4, 5 and 10
        ' store Valeur with Ms True; every other category stores ValeurMB with Ms False. Example:
        ' a row with Valeur 17 and ValeurMB 6.8 gives 17/True for category 3 and 6.8/False for
        ' category 7.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim ListeNP As New List(Of NutrimentProduit)

        'creation des lignes
        For Each ligne As NutrimentCalcul In Me.dgAnalyse.ItemsSource
            Dim NP As New NutrimentProduit With {.Code_nutriment = ligne.Code_nutriment, _
                                                 .Code_produit = produitEnCours.Code_produit, _
                                                 .Code_user = CODE_TECHNICIEN_BASE, _
                                                 .Code_region_user = CODE_REGION_BASE}

            'si le code_categorie final est liquide, engrais ou normal, alors la valeur est en kg_ms
            Select Case produitEnCours.Code_categorie
                Case 3, 4, 5, 10
                    NP.Valeur = ligne.Valeur
                    NP.Ms = True
                Case Else
                    NP.Valeur = ligne.ValeurMB
                    NP.Ms = False
            End Select
            ' Every line is marked as added, including when an existing product is replaced, since
            ' its old rows are deleted first.
            NP.Statut = StatutEnregistrement.Ajoute
            ListeNP.Add(NP)
        Next

        Return ListeNP
    End Function

    ''' <summary>
    '''crée le produit
    ''' </summary>
    ''' <param name="remplace">indique si on créé un nouveau produit ou si on remplace un produit existant</param>
    ''' <param name="codeExistant">code du produit existant</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreerProduit(ByVal remplace As Boolean, ByVal codeExistant As String) As Produit
        ' A new product gets a fresh code from NewCode and the current base user, region and
        ' creation date; a replacement reloads the existing product and changes it in place,
        ' keeping its creation date. Both then take the price from txtPrixMS, flagged as a per-kg
        ' MS price, and get the same fixed formula fields.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim resultat As New Produit

        Try


            'creation du produit
            If remplace = False Then
                '######### PARAMETRES PRODUIT ##############
                resultat = New Produit With {.Nom = Me.txtNom.Text, _
                                             .Code_user = CODE_TECHNICIEN_BASE, _
                                             .Code_region_user = CODE_REGION_BASE, _
                                             .Code_eleveur = RationEnCours.Code_eleveur, _
                                             .Code_produit = CInt(NewCode("PRODUIT")), _
                                             .Code_technicien = CODE_TECHNICIEN_BASE, _
                                             .Date_creation = Date.Now, _
                                             .Code_categorie = CType(Me.cboCategorie.SelectedItem, Categorie).Code_categorie, _
                                             .Code_region = CODE_REGION_BASE, _
                                             .Code_calcul = RationEnCours.Code_calcul, _
                                             .Origine = "ME", _
                                             .Code_marque = 0, _
                                             .Statut = StatutEnregistrement.Ajoute}
            Else
                ' The returned object is the one updated below, so the caller submits these
                ' changes directly.
                resultat = ProduitViewModel.GetElementByCode(CInt(codeExistant), -1, -1)
                '######### PARAMETRES PRODUIT ##############

                'la date de création ne change pas !
                resultat.Code_categorie = CType(Me.cboCategorie.SelectedItem, Categorie).Code_categorie
                resultat.Code_calcul = RationEnCours.Code_calcul
                resultat.Code_region = CODE_REGION_BASE
                resultat.Origine = "ME"
                ' Both origin codes are cleared, so the replaced product no longer points back to
                ' any source product.
                resultat.Code_produit_orig = Nothing
                resultat.Code_entite_orig = Nothing
                resultat.Statut = StatutEnregistrement.AModifier
            End If

            resultat.Date_modif = Date.Now
            ' The price is read back from the displayed text with Val, not from the computed
            ' Single.
            resultat.Prix_kg = Val(Me.txtPrixMS.Text)
            resultat.Prix_affichage = Val(Me.txtPrixMS.Text)
            resultat.Prix_ms = True

            ''----------FORMULE -------------------------
            resultat.Code_ingestibilite = 3
            ' Fixed flags for every mixture created or replaced here.
            resultat.Compose = False
            resultat.Myriade = False
            resultat.Surtaxe = 0

        Catch

        End Try

        Return resultat

    End Function

    ''' <summary>
    ''' affiche le nutriment selectionne
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgAnalyseSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgAnalyse.SelectionChanged
        ' Keeps exactly one analysis row flagged as selected, matching the grid's current
        ' selection, or none.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        'on supprime la selection precedente
        For Each itm As NutrimentCalcul In Me.dgAnalyse.ItemsSource
            itm.Etat.EstSelectionne = False
        Next

        If Not IsNothing(Me.dgAnalyse.SelectedItem) Then
            CType(Me.dgAnalyse.SelectedItem, NutrimentCalcul).Etat.EstSelectionne = True
        End If
    End Sub

    ''' <summary>
    ''' lance l'impression de l'alimentation
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ucBandeauButtons_BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        ' Printing builds an unsaved product: it is never queued on db and nothing is submitted;
        ' with remplace False, CreerProduit ignores CodeExistant.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If Not ValiderCreation() Then
            Exit Sub
        End If

        Dim CodeExistant As String = RenvoieCode(Me.txtNom.Text, "PRODUIT", "", "", False, True)
        Dim nouvelAlimentation As Produit = CreerProduit(False, CodeExistant)
        Dim listeCompo As List(Of NutrimentProduit) = CreerListeNutriments(nouvelAlimentation)

        'on complete les infos manquantes
        For Each ligne In listeCompo
            ' The composition lines are new objects, so each one's NutrimentX is looked up in
            ' db.Nutriment before printing.
            ligne.NutrimentX = (From source In db.Nutriment
                            Where source.Code_nutriment = ligne.Code_nutriment
                            Select source).SingleOrDefault()
        Next

        Impression.ImprimeFicheProduit(nouvelAlimentation, nouvelAlimentation.Code_produit, Location.ELEVEUR, listeCompo)
    End Sub
End Class
