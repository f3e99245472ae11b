' Presents three tabs of products (deletion, archiving and recovery), each built from a source
' grid and a "chosen" grid. The user moves rows between the two grids with the down/up buttons or
' by double-clicking. The banner button shown for the active tab acts on that tab's chosen grid:
' deletion goes through ProduitViewModel.SupprimerProduit, archiving through
' ProduitViewModel.ArchiverProduitSQL, and recovery renames and reactivates products itself before
' db.SubmitChanges. The List(Of Produit) objects held in the grids' ItemsSource are the shared
' state that the move helpers change in place. After each action the affected grids are reloaded
' from the database.
Imports System.Linq.Queryable
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class SuppressionProduit
    ''' <summary>
    ''' Set only by Init. While it is Nothing, closing navigates to the empty page instead of
    ''' reloading and returning to the parent.
    ''' </summary>
    Dim ParentPage As Param_Produit

    ''' <summary>
    ''' The Suppression, Archivage and Récupération lists are all filled here. A restore reloads
    ''' them.
    ''' </summary>
    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitFermer()
        ' These button states match the Suppression tab. TabCtrlProduitsSelectionChanged sets all
        ' three buttons again each time the selected tab changes.
        ucBandeauButtons.btnArchiver.Visibility = Windows.Visibility.Collapsed
        ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible
        tabCtrlProduits.Visibility = Windows.Visibility.Visible

        'Charger les listes de produits
        dgProduitSuppression.ItemsSource = (New ProduitViewModel).GetListeElementsSansRegional(False)
        ' Each grid gets its own ProduitViewModel. The deletion grid uses the list without the
        ' regional elements, and the archiving grid calls GetListeElements with all four flags
        ' False.
        dgProduitArchivage.ItemsSource = (New ProduitViewModel).GetListeElements(False, False, False, False)
        ' ChargerListeProduitsObsoletes returns Nothing after reporting an error, which leaves
        ' this grid with no rows.
        dgProduitRecuperation.ItemsSource = ChargerListeProduitsObsoletes()

        'message de suppression manuelle des produits de l'icownic
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' The label text is replaced only when the Icownic flag is set; otherwise the designer
            ' text stays.
            Me.lblASupprimer_Copy.Text = TraitementChaines.Traduire("Les produits ayant été utilisés dans un calcul seront archivés", False, False, "")
        End If

    End Sub

    ''' <summary>
    ''' Must be called after New so that BtnFermerClick can reload the parent page's list and
    ''' navigate back to it.
    ''' </summary>
    Public Sub Init(ByVal pageProd As Param_Produit)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.ParentPage = pageProd
    End Sub

    Private Sub TabCtrlProduitsSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles tabCtrlProduits.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Tabs are matched by Equals against the named tab items. Any tab other than Archivage or
        ' Suppression falls to the last branch and shows only the Récupérer button.
        If tabCtrlProduits.SelectedItem.Equals(Me.tabArchivage) Then
            Me.ucBandeauButtons.btnArchiver.Visibility = Windows.Visibility.Visible
            Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Collapsed
            Me.ucBandeauButtons.btnRecuperer.Visibility = Windows.Visibility.Collapsed

        ElseIf tabCtrlProduits.SelectedItem.Equals(Me.tabSuppression) Then
            Me.ucBandeauButtons.btnArchiver.Visibility = Windows.Visibility.Collapsed
            Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible
            Me.ucBandeauButtons.btnRecuperer.Visibility = Windows.Visibility.Collapsed

        Else
            Me.ucBandeauButtons.btnRecuperer.Visibility = Windows.Visibility.Visible
            Me.ucBandeauButtons.btnArchiver.Visibility = Windows.Visibility.Collapsed
            Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Collects every product code referenced in four tables for the current technician and region.
    ''' It then returns that user's obsolete products whose code is not among them and whose Statut
    ''' is not 3, sorted by Nom. On an exception it reports the error and returns Nothing.
    ''' </summary>
    Private Function ChargerListeProduits() As List(Of Produit)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim CodesProdUtil As List(Of Integer)
        Dim CodesProdITK As List(Of Integer)
        Dim CodeCompUtilises As List(Of Integer)
        Dim CodeProdExploitation As List(Of Integer)
        Dim listeProd As List(Of Produit)

        Try
            'recuperer les listes des codes produit
            CodesProdUtil = (From source In db.ProduitCalcul
                             Where source.Code_user = Declarations.CODE_TECHNICIEN_BASE And source.Code_region_user = Declarations.CODE_REGION_BASE
                             Select source.Code_produit).Distinct.ToList

            CodesProdITK = (From source In db.QuantiteProduitITK
                            Where source.Code_user = Declarations.CODE_TECHNICIEN_BASE And source.Code_region_user = Declarations.CODE_REGION_BASE
                            Select source.Code_produit).Distinct.ToList

            CodeCompUtilises = (From source In db.CompositionProduit
                                Where source.Code_user = Declarations.CODE_TECHNICIEN_BASE And source.Code_region_user = Declarations.CODE_REGION_BASE
                                Select source.Code_produit_composant).Distinct.ToList

            CodeProdExploitation = (From source In db.ProduitExploitation
                                    Where source.Code_user = Declarations.CODE_TECHNICIEN_BASE And source.Code_region_user = Declarations.CODE_REGION_BASE
                                    Select source.Code_produit).Distinct.ToList

            'concatener les listes
            Dim hpk As New List(Of Integer)
            ' Union drops duplicates, so starting from an empty list hpk ends as the distinct
            ' codes of all four lists. For example, {4, 7} then {7, 9} gives {4, 7, 9}.
            hpk = Enumerable.ToList(Enumerable.Union(hpk, CodesProdUtil))
            hpk = Enumerable.ToList(Enumerable.Union(hpk, CodesProdITK))
            hpk = Enumerable.ToList(Enumerable.Union(hpk, CodeCompUtilises))
            hpk = Enumerable.ToList(Enumerable.Union(hpk, CodeProdExploitation))

            'choper les produits obsoletes qui ne sont pas utilisés dans une composition
            listeProd = (From source In db.Produit
                         Where (source.Obsolete And source.Code_user = Declarations.CODE_TECHNICIEN_BASE And source.Code_region_user = Declarations.CODE_REGION_BASE And Not hpk.Contains(source.Code_produit) And source.Statut <> 3)).OrderBy(Function(source) source.Nom).ToList

            ' ToList yields an empty list, not Nothing, when no product matches.
            Return listeProd

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the current technician's and region's obsolete products flagged Archivage_manuel
    ''' with Statut other than 3, sorted by Nom. Unlike ChargerListeProduits, it does not exclude
    ''' codes referenced elsewhere. It returns Nothing after reporting an exception.
    ''' </summary>
    Private Function ChargerListeProduitsObsoletes() As List(Of Produit)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listeProd As List(Of Produit)

        Try
            'choper les produits obsoletes archivés manuellement qui ne sont pas utilisés dans une composition
            listeProd = (From source In db.Produit
                         Where (source.Obsolete And source.Code_user = Declarations.CODE_TECHNICIEN_BASE And source.Code_region_user = Declarations.CODE_REGION_BASE And source.Archivage_manuel = True And source.Statut <> 3)).OrderBy(Function(source) source.Nom).ToList

            Return listeProd

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' One handler serves all three down buttons. The sender is compared with the first two, and
    ''' anything else is treated as the recovery pair.
    ''' </summary>
    Private Sub BtnDownSuppressionClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnDownSuppression.Click, btnDownArchivage.Click, btnDownRecuperation.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If sender.Equals(Me.btnDownSuppression) Then
            BtnDownClick(Me.dgProduitSuppression, Me.dgProduitSuppressionChoisi)
        ElseIf sender.Equals(Me.btnDownArchivage) Then
            BtnDownClick(Me.dgProduitArchivage, Me.dgProduitArchivageChoisi)
        Else
            BtnDownClick(Me.dgProduitRecuperation, Me.dgProduitRecuperationChoisi)
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected rows of dgProduit into dgProduitChoisi. Both ItemsSource values must be
    ''' List(Of Produit) for the CType casts, and nothing happens without a selection.
    ''' </summary>
    Private Sub BtnDownClick(ByVal dgProduit As DataGrid, ByVal dgProduitChoisi As DataGrid)
        Dim listProd As List(Of Produit)
        Dim listProdTotale As List(Of Produit)

        If Not IsNothing(dgProduit.SelectedItem) Then
            listProd = CType(dgProduitChoisi.ItemsSource, List(Of Produit))
            ' The chosen grid starts with no ItemsSource, so its list is created on the first
            ' move.
            If IsNothing(listProd) Then listProd = New List(Of Produit)

            ' No duplicate check is needed: each moved row leaves the source list, so it cannot be
            ' picked from there again.
            listProd.AddRange(From produit As Produit In dgProduit.SelectedItems)

            'mettre à jour l'affichage
            dgProduitChoisi.ItemsSource = Nothing
            ' A List(Of T) raises no change notifications, so the source is cleared and reassigned
            ' to make the grid redraw the changed rows.
            dgProduitChoisi.ItemsSource = listProd

            'Envoi de la liste des produits présents dans la zone de suppression
            listProdTotale = CType(dgProduit.ItemsSource, List(Of Produit))
            For Each item In dgProduit.SelectedItems
                ' Removal happens in the backing list, which the grid does not observe, so
                ' SelectedItems stays intact for the whole loop until the reset below.
                listProdTotale.Remove(item)
            Next

            'mettre à jour l'affichage
            dgProduit.ItemsSource = Nothing
            dgProduit.ItemsSource = listProdTotale

            ' Clearing the selection prevents the same rows from being moved again by a second
            ' click.
            dgProduit.SelectedItem = Nothing
        End If
    End Sub

    Private Sub BtnUpSuppressionClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnUpSuppression.Click, btnUpArchivage.Click, btnUpRecuperation.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If sender.Equals(Me.btnUpSuppression) Then
            BtnUpClick(Me.dgProduitSuppression, Me.dgProduitSuppressionChoisi)
        ElseIf sender.Equals(Me.btnUpArchivage) Then
            BtnUpClick(Me.dgProduitArchivage, Me.dgProduitArchivageChoisi)
        Else
            BtnUpClick(Me.dgProduitRecuperation, Me.dgProduitRecuperationChoisi)
        End If
    End Sub

    ''' <summary>
    ''' Reverse of BtnDownClick: the selected chosen rows go back to dgProduit, which is re-sorted
    ''' by Nom, while the chosen list keeps its order.
    ''' </summary>
    Private Sub BtnUpClick(ByVal dgProduit As DataGrid, ByVal dgProduitChoisi As DataGrid)
        Dim listProdChoisi As List(Of Produit)
        Dim listProd As List(Of Produit)

        If Not IsNothing(dgProduitChoisi.SelectedItem) Then
            listProdChoisi = CType(dgProduitChoisi.ItemsSource, List(Of Produit))
            ' The source list is expected to exist, since the constructor or a reload filled it.
            listProd = CType(dgProduit.ItemsSource, List(Of Produit))

            'Ajout des produits de la zone de suppression dans la zone de choix
            listProd.AddRange(From produit As Produit In dgProduitChoisi.SelectedItems)

            'mettre à jour l'affichage
            dgProduit.ItemsSource = Nothing
            ' The sort builds a new list, so dgProduit now holds a different List instance than
            ' listProd. For example, returning Beta to [Alpha, Delta] shows [Alpha, Beta, Delta].
            dgProduit.ItemsSource = (From emp In listProd Order By emp.Nom).ToList

            'Supression des produits de la zone de choix
            For Each item In dgProduitChoisi.SelectedItems
                listProdChoisi.Remove(item)
            Next

            'mettre à jour l'affichage
            dgProduitChoisi.ItemsSource = Nothing
            dgProduitChoisi.ItemsSource = listProdChoisi

            dgProduitChoisi.SelectedItem = Nothing

        End If
    End Sub

    Private Sub DgProduitSuppressionChoisiMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgProduitSuppressionChoisi.MouseDoubleClick, dgProduitArchivageChoisi.MouseDoubleClick, dgProduitRecuperationChoisi.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim dep As DependencyObject

        ' Acts only when the visual parent of the clicked element is a ContentPresenter, that is,
        ' a click on a row's cell content. Other double-clicks in the grid do nothing.
        dep = VisualTreeHelper.GetParent(e.OriginalSource)
        If TypeOf dep Is ContentPresenter Then
            ' The sender selects which tab's pair is used; the last branch covers the recovery
            ' grids.
            If sender.Equals(Me.dgProduitSuppressionChoisi) Then
                BtnUpClick(Me.dgProduitSuppression, Me.dgProduitSuppressionChoisi)
            ElseIf sender.Equals(Me.dgProduitArchivageChoisi) Then
                BtnUpClick(Me.dgProduitArchivage, Me.dgProduitArchivageChoisi)
            Else
                BtnUpClick(Me.dgProduitRecuperation, Me.dgProduitRecuperationChoisi)
            End If
        End If
    End Sub

    Private Sub DgProduitSuppressionMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgProduitSuppression.MouseDoubleClick, dgProduitArchivage.MouseDoubleClick, dgProduitRecuperation.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim dep As DependencyObject

        ' Same ContentPresenter test as the chosen-grid handler, but it moves rows down into the
        ' chosen grid.
        dep = VisualTreeHelper.GetParent(e.OriginalSource)
        If TypeOf dep Is ContentPresenter Then
            If sender.Equals(Me.dgProduitSuppression) Then
                BtnDownClick(Me.dgProduitSuppression, Me.dgProduitSuppressionChoisi)
            ElseIf sender.Equals(Me.dgProduitArchivage) Then
                BtnDownClick(Me.dgProduitArchivage, Me.dgProduitArchivageChoisi)
            Else
                BtnDownClick(Me.dgProduitRecuperation, Me.dgProduitRecuperationChoisi)
            End If
        End If
    End Sub

    Public Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim i As Integer
        Dim msg As String

        ' Only a grid that never received rows is refused here. A chosen list emptied by moving
        ' its rows back up is not Nothing, so it reaches the confirmation with Count 0.
        If IsNothing(dgProduitSuppressionChoisi.ItemsSource) Then
            MsgBox(TraitementChaines.Traduire("Choisissez d'abord un produit !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            'Récupération du dataSource de la DataGrid
            Dim dgp As List(Of Produit) = dgProduitSuppressionChoisi.ItemsSource

            ' Exactly one product gives the singular question; any other count gives the plural
            ' one.
            If dgp.Count = 1 Then
                msg = TraitementChaines.Traduire("Etes-vous sûr de vouloir supprimer ce produit ?", False, False, "")
            Else
                msg = TraitementChaines.Traduire("Etes-vous sûr de vouloir supprimer ces produits ?", False, False, "")
            End If

            'Affichage de la demande de confirmation
            i = MsgBox(msg, MsgBoxStyle.OkCancel, Nothing)

            ' Only OK continues. Cancel leaves both grids and the database untouched.
            If i = MsgBoxResult.Ok Then

                Dim hpk As List(Of Integer) = Nothing
                Dim prodInfo As String = ""
                Dim produitsHistorises As New List(Of Produit)

                'Forcer le curseur en mode "sablier" pendant les traitements
                Mouse.OverrideCursor = Cursors.Wait

                Dim pdtvm As New ProduitViewModel
                ' The whole chosen list is passed at once, with hpk starting as Nothing and
                ' prodInfo as an empty string.
                pdtvm.SupprimerProduit(dgp, hpk, prodInfo, True, True)

                'Rafraichir les vues
                dgProduitSuppressionChoisi.ItemsSource = produitsHistorises
                ' The chosen grid is set to a new empty list, and the deletion and recovery grids
                ' are reloaded from the database; the archiving grid is not reloaded here.
                dgProduitSuppression.ItemsSource = (New ProduitViewModel).GetListeElementsSansRegional(False)
                dgProduitRecuperation.ItemsSource = ChargerListeProduitsObsoletes()

                'Rétablir le curseur
                Mouse.OverrideCursor = Cursors.Arrow

                ' The success message is shown once SupprimerProduit has returned without an
                ' exception reaching this handler.
                MsgBox(TraitementChaines.Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clicking the deletion source grid clears the selection of all three chosen grids, so only
    ''' one side has selected rows for the move buttons.
    ''' </summary>
    Private Sub DgProduitSuppressionMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgProduitSuppression.MouseDown
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        dgProduitSuppressionChoisi.SelectedItem = Nothing
        dgProduitArchivageChoisi.SelectedItem = Nothing
        dgProduitRecuperationChoisi.SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' Mirror of the handler above: clicking the chosen deletion grid clears the selection in all
    ''' three source grids.
    ''' </summary>
    Private Sub DgProduitSuppressionChoisiMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgProduitSuppressionChoisi.MouseDown
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        dgProduitSuppression.SelectedItem = Nothing
        dgProduitArchivage.SelectedItem = Nothing
        dgProduitRecuperation.SelectedItem = Nothing
    End Sub

    Private Sub DgProduitSuppressionSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgProduitSuppression.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Each pair of SelectionChanged handlers keeps at most one grid of a tab selected. A new
        ' selection on one side clears the other side, so BtnDownClick and BtnUpClick never see
        ' both.
        If Not IsNothing(dgProduitSuppression.SelectedItem) Then
            dgProduitSuppressionChoisi.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DgProduitSuppressionChoisiSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgProduitSuppressionChoisi.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(dgProduitSuppressionChoisi.SelectedItem) Then
            dgProduitSuppression.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DgProduitArchivageSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgProduitArchivage.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Same rule as the deletion pair, applied to the archiving grids.
        If Not IsNothing(dgProduitArchivage.SelectedItem) Then
            dgProduitArchivageChoisi.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DgProduitArchivageChoisiSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgProduitArchivageChoisi.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(dgProduitArchivageChoisi.SelectedItem) Then
            dgProduitArchivage.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DgProduitRecuperationSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgProduitRecuperation.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Same rule again, applied to the recovery grids.
        If Not IsNothing(dgProduitRecuperation.SelectedItem) Then
            dgProduitRecuperationChoisi.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DgProduitRecuperationChoisiSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgProduitRecuperationChoisi.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(dgProduitRecuperationChoisi.SelectedItem) Then
            dgProduitRecuperation.SelectedItem = Nothing
        End If
    End Sub

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' With a parent page and the Fermer button as sender, the parent's list is reloaded before
        ' returning. With no parent page, or any other sender, the empty page is shown.
        If Not IsNothing(Me.ParentPage) Then
            If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
                Me.ParentPage.ChargerListeElement(0, False)

                If Not IsNothing(Me.NavigationService) Then
                    Me.NavigationService.Navigate(Me.ParentPage)
                Else
                    ' Without a NavigationService the page is hosted directly in a Window, which
                    ' is closed instead.
                    CType(Me.Parent, Window).Close()
                End If

            Else
                ' Reached when the sender is not the Fermer button; the parent page is neither
                ' reloaded nor shown.
                Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            End If

        Else
            Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)

        End If
    End Sub

    Private Sub BtnRecupererClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnRecupererClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' As with deletion, only a chosen grid that never received rows is refused.
        If IsNothing(dgProduitRecuperationChoisi.ItemsSource) Then
            MsgBox(TraitementChaines.Traduire("Choisissez d'abord un produit !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            Dim listProd As List(Of Produit)
            Dim nouvListProd As List(Of Produit)

            listProd = dgProduitRecuperationChoisi.ItemsSource
            nouvListProd = New List(Of Produit)

            Mouse.OverrideCursor = Cursors.Wait
            Dim listeProdNonRecuperes As String = ""
            Dim anciensEtats As New List(Of Object())
            Dim recupOK As Boolean = False

            Try
                For Each emp As Produit In listProd
                    ' A product is recovered only when its Origine is not "T" and it has a
                    ' Code_produit_orig. Every other product is added to the list of names
                    ' reported as not recovered.
                    If emp.Origine <> "T" And emp.Code_produit_orig IsNot Nothing Then

                        ' InStrRev gives the 1-based position of the last "~", or 0 when the name
                        ' has none. A name without "~" cannot be recovered and is reported.
                        Dim index As Integer = InStrRev(emp.Nom, "~")
                        If index = 0 Then
                            listeProdNonRecuperes = listeProdNonRecuperes & emp.Nom & vbCrLf
                            Continue For
                        End If

                        ' Keeps the text before the last tilde. For example, "Urée~2" has index 5
                        ' and gives "Urée".
                        Dim nouvName As String = Left(emp.Nom, index - 1)

                        Dim rajout As Integer = 1
                        Dim nomOK As Boolean = False

                        'verifier si l'entité avec le nouv nom n'existe pas deja pour la région & le technicien courant
                        While nomOK = False
                            ' The lookup filters on nom only. Single quotes are doubled so the
                            ' name fits inside the SQL string literal.
                            Dim sql As String = "Select * from PRODUIT where nom = '" & Replace(nouvName, "'", "''") & "'"

                            If Declarations.myBaseConnector.IsLigneExists(sql) Then
                                ' Each clash appends the counter to the current candidate, cut to
                                ' keep the total within 50 characters. "Urée" taken gives "Urée1";
                                ' if that is taken too, Left("Urée1", 49) & 2 gives "Urée12".
                                nouvName = Left(nouvName, 50 - rajout.ToString.Length) & rajout
                                rajout += 1
                            Else
                                nomOK = True
                            End If
                        End While

                        ' The old name, Obsolete, Transfert_manuel and Date_archivage are stored
                        ' before any change so the catch block can put them back on each modified
                        ' product.
                        anciensEtats.Add(New Object() {emp, emp.Nom, emp.Obsolete, emp.Transfert_manuel, emp.Date_archivage})
                        emp.Nom = nouvName
                        emp.Obsolete = False
                        emp.Transfert_manuel = False
                        emp.Date_archivage = Nothing
                    Else
                        listeProdNonRecuperes = listeProdNonRecuperes & emp.Nom & vbCrLf

                    End If
                Next

                ' Renames are committed in a single call after the loop. An exception inside the
                ' loop skips this call, and the Produit objects already changed get their previous
                ' values back.
                db.SubmitChanges()
                ' recupOK becomes True only after SubmitChanges returns, so the success message
                ' depends on the commit.
                recupOK = True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                For Each ancien As Object() In anciensEtats
                    Dim p As Produit = DirectCast(ancien(0), Produit)
                    p.Nom = ancien(1)
                    p.Obsolete = ancien(2)
                    p.Transfert_manuel = ancien(3)
                    p.Date_archivage = ancien(4)
                Next
            End Try

            ' nouvListProd receives no items in this method, so the chosen recovery grid is
            ' emptied whatever the outcome.
            Me.dgProduitRecuperationChoisi.ItemsSource = nouvListProd

            'faire remonter les produits
            Me.dgProduitArchivage.ItemsSource = (New ProduitViewModel).GetListeElements(False, False, False, False)
            ' All three source grids are reloaded, so recovered products leave the recovery list
            ' and show up again in the other lists.
            Me.dgProduitSuppression.ItemsSource = (New ProduitViewModel).GetListeElementsSansRegional(False)
            Me.dgProduitRecuperation.ItemsSource = ChargerListeProduitsObsoletes()

            Mouse.OverrideCursor = Cursors.Arrow
            ' Names that could not be recovered are listed one per line, and this message can
            ' appear alongside the success message.
            If listeProdNonRecuperes <> "" Then
                MsgBox(TraitementChaines.Traduire("Impossible de récupérer ses produits : ", False, False, "") & vbCrLf & listeProdNonRecuperes & vbCrLf, MsgBoxStyle.OkOnly, Nothing)
            End If
            If recupOK Then MsgBox(TraitementChaines.Traduire("Récupération effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

        End If
    End Sub

    Private Sub BtnArchiverClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnArchiverClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Same guard as deletion and recovery: only a chosen grid that never received rows is
        ' refused.
        If IsNothing(dgProduitArchivageChoisi.ItemsSource) Then
            MsgBox(TraitementChaines.Traduire("Choisissez d'abord un produit !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            Dim listProd As List(Of Produit)
            Dim nouvListProd As List(Of Produit)

            listProd = dgProduitArchivageChoisi.ItemsSource
            nouvListProd = New List(Of Produit)

            Mouse.OverrideCursor = Cursors.Wait
            Dim archiveOK As Boolean = False

            Try
                For Each emp As Produit In listProd
                    ' Each product is archived in turn, and all changes are submitted once at the
                    ' end. A product that could not be archived stays in the chosen list.
                    If Not ProduitViewModel.ArchiverProduitSQL(emp, False) Then nouvListProd.Add(emp)
                Next
                ' Archiving changes are submitted in one call after every product has been
                ' processed.
                db.SubmitChanges()
                ' Archiving counts as successful only when no product failed and SubmitChanges did
                ' not throw. An exception skips this line, so archiveOK stays False.
                archiveOK = (nouvListProd.Count = 0)
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

            ' The chosen list keeps only the products that could not be archived. The message
            ' after it is shown only when every product was archived and submitted.
            Me.dgProduitArchivageChoisi.ItemsSource = nouvListProd

            ' Only the recovery grid is reloaded after archiving.
            Me.dgProduitRecuperation.ItemsSource = ChargerListeProduitsObsoletes()
            ' The recovery tab is hidden when the reload yields no rows, which includes a reload
            ' that returned Nothing after an error.
            If Me.dgProduitRecuperation.Items.Count = 0 Then
                Me.tabRecuperation.Visibility = Windows.Visibility.Collapsed
            Else
                Me.tabRecuperation.Visibility = Windows.Visibility.Visible
            End If

            Mouse.OverrideCursor = Cursors.Arrow
            ' The confirmation appears only when archiveOK was set, so a partial archive shows no
            ' message.
            If archiveOK Then MsgBox(TraitementChaines.Traduire("Archivage effectué!", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

        End If
    End Sub
End Class
