' Lets the user build an ordered set of products by moving items between two list views: the
' available products, read from the database, and the chosen ones. One of two Init overloads seeds
' the chosen list and the hidden codes, then ChargerListeProduits queries db.Produit for
' everything not already chosen or hidden. The arrow buttons and double-clicks then move items by
' editing the bound List(Of Produit) objects and rebinding them. CodeEtape, set by Init, changes
' the category filter and, when it is 11, caps the chosen list at three products. Validation
' copies the chosen codes, in displayed order, into ListeResultats before raising Valider so the
' host can read them.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ListeProduitsEleveur
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Fermer passes on the button strip's close click unchanged; Valider is raised only after
    ''' ListeResultats has been rebuilt.
    ''' </summary>
    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler

    ''' <summary>
    ''' Nothing until the first validation, then refilled from scratch on each one with Code_produit
    ''' values in the chosen list's display order.
    ''' </summary>
    Public ListeResultats As List(Of Integer)
    ''' <summary>
    ''' Each Init overload overwrites this; the value 11 switches on the fixed category set and the
    ''' three-product cap.
    ''' </summary>
    Public CodeEtape As Integer = 5

    ''' <summary>
    ''' Only the breeder overload of Init sets this, so after the step overload alone it stays 0 and
    ''' the unchecked breeder filter matches only products whose Code_eleveur is 0.
    ''' </summary>
    Dim _codeEleveur As Integer
    ''' <summary>
    ''' Product codes kept out of the available list even when they are not in the chosen list.
    ''' </summary>
    Dim listeCodesACacher As New List(Of Integer)

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        listeCodesACacher = New List(Of Integer)
        ' The add-product button shown here is handled by BtnAjouterProduitClick.
        ucBandeauButtons.InitValiderFermer()
        ucBandeauButtons.btnAjouterProduit.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Takes ProduitX from each ProduitCalcul without removing duplicates, and resets the hidden
    ''' codes so that none carry over from an earlier call to the step overload.
    ''' </summary>
    Public Sub Init(listeProduits As List(Of ProduitCalcul), eleveur As Eleveur, ration As Ration)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        CodeEtape = 5
        _codeEleveur = eleveur.Code_eleveur

        'initialise la liste interdite d'accès aux produits
        listeCodesACacher = New List(Of Integer)

        Dim listeProduitsChoisis As New List(Of Produit)
        ' With no list given, the chosen side is bound to an empty List(Of Produit), so the loader
        ' and the move handlers always find a list to read.
        If Not (IsNothing(listeProduits)) Then listeProduitsChoisis = listeProduits.Select(Function(item) item.ProduitX).ToList()
        lvProduitsChoisis.ItemsSource = listeProduitsChoisis

        ' Must run after the chosen ItemsSource is set, because the query excludes the codes it
        ' reads from that list.
        ChargerListeProduits()

        'supprime le graphisme selection
        lvProduitsChoisis.SelectedItem = Nothing
        lvProduitsEleveur.SelectedItem = Nothing

        txtRecherche.Focus()
    End Sub

    'surcharge pour la vue du plan de redispersion
    Public Sub Init(listeProduits As List(Of ProduitCalcul), etapeCI As Integer, ration As Ration, Optional listeCodes As List(Of Integer) = Nothing)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        CodeEtape = etapeCI

        Dim listeProduitsChoisis As New List(Of Produit)
        Dim listeProduitsChoisisInt As New List(Of Integer)
        If Not (IsNothing(listeCodes)) Then listeCodesACacher = listeCodes
        If Not (IsNothing(listeProduits)) Then
            For Each pr As ProduitCalcul In listeProduits
                If Not (listeProduitsChoisisInt.Contains(pr.Code_produit)) Then
                    listeProduitsChoisis.Add(pr.ProduitX)
                    listeProduitsChoisisInt.Add(pr.Code_produit)
                End If
            Next
        End If

        lvProduitsChoisis.ItemsSource = listeProduitsChoisis

        ChargerListeProduits()

        'supprime le graphisme selection
        lvProduitsChoisis.SelectedItem = Nothing
        lvProduitsEleveur.SelectedItem = Nothing

        txtRecherche.Focus()
    End Sub

    ''' <summary>
    ''' By default only products of CODE_MARQUE_DEFAUT or brand 0 pass; with toutesLesMarques, every
    ''' code in db.Marque is accepted.
    ''' </summary>
    Private Sub ChargerListeProduits(Optional ByVal toutesLesMarques As Boolean = False)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Reads the chosen list as it stands now, so a reload after adding a product or
            ' toggling the checkbox never offers a product that is already chosen.
            Dim listerestrictionsProduitsChoisis As List(Of Integer) = (From produit As Produit In lvProduitsChoisis.ItemsSource Select produit.Code_produit).ToList()

            Dim listerestrictionsObsoletes As List(Of Integer)
            If toutesLesMarques Then
                listerestrictionsObsoletes = (From marque As Marque In db.Marque Select marque.Code_marque).ToList()
            Else
                listerestrictionsObsoletes = {CODE_MARQUE_DEFAUT, 0}.ToList()
            End If

            Dim listerestrictionsCategories As List(Of Integer)

            'ici le test pour les redispersions
            If CodeEtape = 11 Then
                listerestrictionsCategories = {1, 2, 6, 7, 8, 9}.ToList()
            Else
                listerestrictionsCategories = (From cat As Categorie In db.Categorie Select cat.Code_categorie).ToList()
            End If

            ' Declared without a type; both branches yield a List(Of Produit) sorted by Nom, which
            ' the move handlers read back as List(Of Produit).
            Dim listeProduitsEleveur
            ' When checked, the breeder condition is dropped. When unchecked, only products of
            ' this breeder or with Code_eleveur 0 pass.
            If chkEleveurs.IsChecked Then
                listeProduitsEleveur = (From pr In db.Produit
                            Where pr.Code_user = CODE_TECHNICIEN_BASE And
                                  pr.Code_region_user = CODE_REGION_BASE And
                                  Not listerestrictionsProduitsChoisis.Contains(pr.Code_produit) And
                                  Not listeCodesACacher.Contains(pr.Code_produit) And
                                  listerestrictionsCategories.Contains(pr.Code_categorie) And
                                  Not (pr.Obsolete) And
                                  pr.Statut <> CByte(3) And
                                  listerestrictionsObsoletes.Contains(CInt(pr.Code_marque))
                            Select pr
                            Order By pr.Nom).ToList
            Else
                listeProduitsEleveur = (From pr In db.Produit
                            Where pr.Code_user = CODE_TECHNICIEN_BASE And
                                  pr.Code_region_user = CODE_REGION_BASE And
                                  Not listerestrictionsProduitsChoisis.Contains(pr.Code_produit) And
                                  Not listeCodesACacher.Contains(pr.Code_produit) And
                                  (pr.Code_eleveur = _codeEleveur Or
                                   pr.Code_eleveur = 0) And
                                  listerestrictionsCategories.Contains(pr.Code_categorie) And
                                  Not (pr.Obsolete) And
                                  pr.Statut <> CByte(3) And
                                  listerestrictionsObsoletes.Contains(CInt(pr.Code_marque))
                            Select pr
                            Order By pr.Nom).ToList
            End If

            lvProduitsEleveur.ItemsSource = listeProduitsEleveur
        Catch ex As Exception
            ' On a failed query the error is logged and the available list keeps its previous
            ' source.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub BtnLeftClick(sender As Object, e As Windows.RoutedEventArgs) Handles btnLeft.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If Not (IsNothing(lvProduitsChoisis.SelectedItems)) Then

            Dim listProduitsChoisis As List(Of Produit) = lvProduitsChoisis.ItemsSource
            Dim listProduitsEleveur As List(Of Produit) = lvProduitsEleveur.ItemsSource

            ' Returned products are appended first; the sort below puts them back in Nom order.
            listProduitsEleveur.AddRange(lvProduitsChoisis.SelectedItems.Cast(Of Produit))

            ' A plain List raises no change notifications, so the source is cleared and set again
            ' to make the view redraw.
            lvProduitsEleveur.ItemsSource = Nothing
            ' This builds a new sorted List, so the available side is bound to a different list
            ' object from here on.
            lvProduitsEleveur.ItemsSource = (From emp In listProduitsEleveur
                               Order By emp.Nom
                               Select emp).ToList()

            For Each item In lvProduitsChoisis.SelectedItems
                listProduitsChoisis.Remove(item)
            Next

            lvProduitsChoisis.ItemsSource = Nothing
            ' Rebinding clears the selection, which also hides the up and down buttons through the
            ' SelectionChanged handler.
            lvProduitsChoisis.ItemsSource = listProduitsChoisis
            lvProduitsChoisis.SelectedItem = Nothing
        End If
    End Sub

    Private Sub BtnRightClick(sender As Object, e As Windows.RoutedEventArgs) Handles btnRight.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If Not (IsNothing(lvProduitsEleveur.SelectedItems)) Then
            ' At step 11 the move is refused when it would take the chosen products beyond three;
            ' other steps have no limit.
            If (CodeEtape <> 11) Or (lvProduitsChoisis.Items.Count < 3 AndAlso lvProduitsChoisis.Items.Count + lvProduitsEleveur.SelectedItems.Count <= 3) Then
                Dim listProduitsChoisis As List(Of Produit) = lvProduitsChoisis.ItemsSource.Cast(Of Produit)
                listProduitsChoisis.AddRange(lvProduitsEleveur.SelectedItems.Cast(Of Produit))

                lvProduitsChoisis.ItemsSource = Nothing
                ' Added products go to the end of the chosen order, unsorted, unlike the available
                ' list.
                lvProduitsChoisis.ItemsSource = listProduitsChoisis


                Dim listProduitsEleveur As List(Of Produit) = lvProduitsEleveur.ItemsSource

                For Each item In lvProduitsEleveur.SelectedItems
                    listProduitsEleveur.Remove(item)
                Next

                lvProduitsEleveur.ItemsSource = Nothing
                ' Only removals happened here, so the available list keeps its Nom order without
                ' re-sorting.
                lvProduitsEleveur.ItemsSource = listProduitsEleveur
                lvProduitsEleveur.SelectedItem = Nothing
            Else
                ' Reached, for example, with 2 chosen and 2 selected (2 + 2 = 4 > 3), or with 3
                ' already chosen; nothing is moved.
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous ne pouvez choisir que 3 produits", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
        End If
    End Sub

    Private Sub LvProduitsChoisisMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduitsChoisis.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' A double-click whose original element does not have a StackPanel as its visual parent is
        ' ignored. Otherwise that element's DataContext becomes the only selection, so only that
        ' product moves.
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)

        If (TypeOf (parent) Is StackPanel) Then
            lvProduitsChoisis.SelectedItem = e.OriginalSource.DataContext

            ' Goes through the button handler, so the same rebinding rules apply as for a click.
            BtnLeftClick(sender, New RoutedEventArgs)
        End If
    End Sub

    Private Sub LvProduitsEleveurKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvProduitsEleveur.KeyDown
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Any key pressed in the available list sends focus to the search box, so typing there
        ' continues the search.
        txtRecherche.Focus()
    End Sub

    Private Sub LvProduitsEleveurMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduitsEleveur.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim parent As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)

        If (TypeOf (parent) Is StackPanel) Then
            lvProduitsEleveur.SelectedItem = e.OriginalSource.DataContext

            ' Calls BtnRightClick, so the three-product cap at step 11 applies to double-clicks
            ' too.
            BtnRightClick(sender, New RoutedEventArgs)
        End If
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        RaiseEvent Fermer(sender, e)
    End Sub

    Public Sub BtnValiderClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' A new list on each validation; it stays empty when nothing is chosen.
        ListeResultats = New List(Of Integer)

        If Not (IsNothing(lvProduitsChoisis.ItemsSource)) Then
            For Each item In lvProduitsChoisis.ItemsSource
                Dim pr As Produit = TryCast(item, Produit)
                If pr IsNot Nothing Then
                    ListeResultats.Add(pr.Code_produit)
                End If
            Next
        End If

        RaiseEvent Valider(sender, e)

    End Sub

    ''' <summary>
    ''' Clearing the text fires TextChanged with an empty string, which returns at once, so the
    ''' product found by the search stays selected.
    ''' </summary>
    Private Sub TxtRechercheLostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtRecherche.LostFocus
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        txtRecherche.Text = ""
    End Sub

    Private Sub TxtRechercheTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRecherche.TextChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Both sides are upper-cased, so the prefix match ignores case. The first match in Nom
        ' order is selected and scrolled into view: typing "b" then "l" moves the selection to the
        ' first name starting with "BL".
        Dim texteRecherche As String = txtRecherche.Text.ToUpper
        ' Returning here also keeps the clearing done on lost focus from changing the selection.
        If texteRecherche = "" Then Return

        'recherche du premier caractère
        For Each item In lvProduitsEleveur.ItemsSource
            ' Nom is read late-bound, so this works on any item type that exposes it.
            If item.Nom.ToString.ToUpper.StartsWith(texteRecherche) Then
                lvProduitsEleveur.SelectedItem = item
                lvProduitsEleveur.ScrollIntoView(item)
                Exit For
            End If
        Next

    End Sub

    Private Sub BtnAjouterProduitClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' ShowDialog blocks until the modal product editor closes; the reload afterwards shows a
        ' product created there if it passes the current filters.
        Dim p As New Param_Produit
        p.SetProduit(Location.ELEVEUR, 0, False)
        p.Init(Me)
        Dim windowVide As New WindowVide
        windowVide.Owner = MyMainWindow
        windowVide.Content = p
        windowVide.ShowDialog()

        ChargerListeProduits()
    End Sub

    Private Sub ChkObsoletesClick(sender As Object, e As Windows.RoutedEventArgs) Handles chkEleveurs.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Toggles the breeder filter by reloading; chosen products stay excluded because the
        ' loader reads the chosen list.
        ChargerListeProduits()
    End Sub

    Private Sub BtnDownClick(sender As Object, e As Windows.RoutedEventArgs) Handles btnDown.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Swaps the selected product with the next one: index 1 of 4 moves to 2, while the last
        ' item does not move.
        Dim index As Integer = lvProduitsChoisis.SelectedIndex
        Dim item As Produit = lvProduitsChoisis.SelectedItem
        Dim list As List(Of Produit) = lvProduitsChoisis.ItemsSource

        If index < 0 Then Return

        If index + 1 < lvProduitsChoisis.Items.Count Then
            list.RemoveAt(index)
            list.Insert(index + 1, item)

            ' Rebinding drops the selection, so the moved item is selected again. This keeps the
            ' arrows visible and lets repeated clicks move it further.
            lvProduitsChoisis.ItemsSource = Nothing
            lvProduitsChoisis.ItemsSource = list
            lvProduitsChoisis.SelectedItem = item
        End If
    End Sub

    Private Sub BtnUpClick(sender As Object, e As Windows.RoutedEventArgs) Handles btnUp.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim index As Integer = lvProduitsChoisis.SelectedIndex
        Dim item As Produit = lvProduitsChoisis.SelectedItem
        Dim list As List(Of Produit) = lvProduitsChoisis.ItemsSource

        If index < 0 Then Return

        ' The first item cannot move up; the method then leaves the list untouched.
        If index > 0 Then
            list.RemoveAt(index)
            list.Insert(index - 1, item)

            lvProduitsChoisis.ItemsSource = Nothing
            lvProduitsChoisis.ItemsSource = list
            lvProduitsChoisis.SelectedItem = item
        End If

    End Sub

    Private Sub LvProduitsChoisisSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvProduitsChoisis.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' The up and down buttons show only while a chosen product is selected.
        If Not IsNothing(lvProduitsChoisis.SelectedItem) Then
            btnDown.Visibility = Visibility.Visible
            btnUp.Visibility = Visibility.Visible
        Else
            btnDown.Visibility = Visibility.Collapsed
            btnUp.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' A mouse press on the control that no child has handled returns focus to the search box.
    ''' </summary>
    Public Sub ListeProduitsEleveurMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        txtRecherche.Focus()
    End Sub
End Class
