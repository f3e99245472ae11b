Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ChoixProduitsEolia

#Region " Variables "
    ''' <summary>
    ''' Code de l'etape pour laquelle on doit charger les produits
    ''' </summary>
    Private codeEtape As Integer
#End Region

#Region " Evènements "
    ''' <summary>
    ''' Evènement fermer le UserControl
    ''' </summary>
    Public Event Fermer As EventHandler

    ''' <summary>
    ''' Evènement valider le choix des produits eolia
    ''' </summary>
    Public Event Valider As EventHandler
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Liste des produits choisis pour l étape sélectionnée
    ''' </summary>
    Public listeResultats As List(Of ProduitEolia)

    ''' <summary>
    ''' Numero du bloc Eolia
    ''' </summary>
    Public noBloc As Integer
#End Region

    ''' <summary>
    ''' Constructeur du user control
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitValiderFermer()

    End Sub

#Region "Initialisation"
    ''' <summary>
    ''' Initialisation pour la gestion des produits eolia
    ''' </summary>
    ''' <param name="listeEolia">Liste des produits eolia choisis</param>
    Public Sub Init(ByVal listeEolia As List(Of ProduitEolia), ByVal newEtape As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listeEoliaChoisisTmp As New List(Of ProduitEolia)
        For Each produit As ProduitEolia In listeEolia
            Dim produitTmp As ProduitEolia
            produitTmp = produit.Clone
            produitTmp.Etat.Visible = Visibility.Visible
            listeEoliaChoisisTmp.Add(produitTmp)
        Next

        ' Binds the copies, so adds and removes reach the caller only through listeResultats on
        ' Valider. It must be bound before loading, since the load hides the products already chosen.
        lvProduitsChoisis.ItemsSource = listeEoliaChoisisTmp
        ' Set before the load, which reads it to filter by step.
        Me.codeEtape = newEtape

        ChargerListeProduits()
    End Sub
#End Region

#Region " Gestion de la liste des produits eolia "

    ''' <summary>
    ''' Permet de charger la liste des produits eolia
    ''' </summary>
    Private Sub ChargerListeProduits(Optional ByVal allProduits As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' Guards calls made before Init has bound the chosen list, such as a checkbox change.
            If IsNothing(lvProduitsChoisis.ItemsSource) Then
                Exit Sub
            End If
            ' Chosen products are matched by Code_produit_eolia rather than by reference, because
            ' each list holds its own clones.
            Dim listeChoisis = (From produit As ProduitEolia In lvProduitsChoisis.ItemsSource Select produit.Code_produit_eolia).ToList
            Dim listeTmp As Object
            ' Checked box shows only the products fitting the step; unchecked shows every product
            ' of the region.
            If Not allProduits Then
                'Chargement produit adapté
                listeTmp = ProduitEoliaViewModel.GetListeElementsByEtape(codeEtape, CODE_REGION_BASE, CODE_PAYS_BASE)
            Else
                'Chargement de tous les produits
                listeTmp = ProduitEoliaViewModel.GetListeElementsByRegion(CODE_REGION_BASE, CODE_PAYS_BASE)
            End If

            Dim lstProduits As List(Of ProduitEolia) = FunctionsApplication.CloneListe(listeTmp)
            For Each produit In lstProduits
                If listeChoisis.Contains(produit.Code_produit_eolia) Then
                    ' A chosen product is hidden rather than removed, so BtnDownClick can show it
                    ' again by finding it by code.
                    produit.Etat.Visible = Visibility.Collapsed
                Else
                    produit.Etat.Visible = Visibility.Visible
                End If
            Next
            lvProduitsEolia.ItemsSource = lstProduits
        Catch ex As Exception
            ' Errors are logged and swallowed; the candidate list keeps its previous contents.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Permet de charger la liste des produits eolia correspondant à l etape selectionnée
    ''' </summary>
    Private Sub ChkAdapteChecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkAdapte.Checked
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChargerListeProduits()
    End Sub

    ''' <summary>
    ''' Permet d afficher tous les produits
    ''' </summary>
    Private Sub ChkAdapteUnchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkAdapte.Unchecked
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChargerListeProduits(True)
    End Sub
#End Region

#Region " Gestions des produits "

    ''' <summary>
    ''' Ajout d un produit à la liste
    ''' </summary>
    Private Sub BtnUpClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUp.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(lvProduitsEolia.SelectedItem) Then
            ' At most four products; the check runs before adding, so a fifth is refused with a
            ' message.
            If lvProduitsChoisis.Items.Count < 4 Then
                DirectCast(lvProduitsEolia.SelectedItem, ProduitEolia).Etat.Visible = Visibility.Collapsed
                Dim listeTmp As List(Of ProduitEolia) = lvProduitsChoisis.ItemsSource
                listeTmp.Add(lvProduitsEolia.SelectedItem.Clone)
                ' Set after the clone so the chosen copy is shown whatever state it carried from
                ' the source collapsed just above.
                listeTmp.Last.Etat.Visible = Visibility.Visible
                ' A List(Of T) sends no change notification, and assigning the same reference
                ' again would not refresh, so the source is cleared first to force the ListView to
                ' redraw.
                lvProduitsChoisis.ItemsSource = Nothing
                lvProduitsChoisis.ItemsSource = listeTmp
                lvProduitsEolia.SelectedItem = Nothing
            Else
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous ne pouvez choisir que 4 produits"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Suppression d un produit de la liste
    ''' </summary>
    Private Sub BtnDownClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDown.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(lvProduitsChoisis.SelectedItem) Then
            ' Read before removal, since the selected item is gone afterwards.
            Dim idProduit As Integer = DirectCast(lvProduitsChoisis.SelectedItem, ProduitEolia).Code_produit_eolia
            Dim listeTmp As List(Of ProduitEolia) = lvProduitsChoisis.ItemsSource
            listeTmp.Remove(lvProduitsChoisis.SelectedItem)
            ' Cleared before rebinding so the ListView shows the removal.
            lvProduitsChoisis.ItemsSource = Nothing
            lvProduitsChoisis.ItemsSource = listeTmp

            For Each produit As ProduitEolia In lvProduitsEolia.ItemsSource
                If produit.Code_produit_eolia = idProduit Then
                    produit.Etat.Visible = Visibility.Visible
                    ' Exit Sub leaves the method, so the selection reset below runs only when no
                    ' candidate has this code.
                    Exit Sub
                End If
            Next
            lvProduitsChoisis.SelectedItem = Nothing
        End If
    End Sub
#End Region

#Region " Boutons Fermer / Valider "

    ''' <summary>
    ''' Permet de fermer le choix de produits
    ''' </summary>
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        RaiseEvent Fermer(sender, e)
    End Sub

    ''' <summary>
    ''' Permet de valider le choix de produits
    ''' </summary>
    Public Sub BtnValiderClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Hands back the bound list itself, with no copy made here.
        Me.listeResultats = lvProduitsChoisis.ItemsSource
        RaiseEvent Valider(sender, e)
    End Sub
#End Region

#Region " Gestion des clics souris "

    Private Sub LvProduitsChoisisMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduitsChoisis.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' A double-click on the chosen list removes the selected product.
        BtnDownClick(sender, New RoutedEventArgs)
    End Sub

    Private Sub LvProduitsEoliaMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduitsEolia.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(lvProduitsEolia.SelectedItem) Then Exit Sub

        Dim parent As DependencyObject = System.Windows.Media.VisualTreeHelper.GetParent(e.OriginalSource)
        ' Acts only when the clicked element sits in a ContentPresenter, that is on an item's
        ' content, and not on empty space or the scroll bar.
        If TypeOf (parent) Is ContentPresenter Then
            BtnUpClick(sender, New RoutedEventArgs)
        End If
    End Sub

#End Region

End Class
