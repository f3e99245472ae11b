' A user control for choosing an existing product to copy from. It shows either one list for a
' single product level or, in creation mode, three tabs for breeder, regional and national
' products. The two ChargerListeProduit overloads fill the lists and set the creationProduit and
' modificationProduit flags. BtnOkClick reads those flags to decide which list to take the
' selection from, and stores it in ProduitCopieEnCours and typeProduitCopie before raising
' Valider, so a handler can read both fields. Typing in txtNom selects the first product whose
' name matches, and closing raises Fermer, asking for confirmation first in pure creation mode.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Logique d'interaction pour CopieProduitExistant.xaml
''' </summary>
Partial Public Class CopieProduitExistant
    Inherits UserControl
    ''' <summary>
    ''' The level of the list the selection comes from. The loaders set it, and in creation mode
    ''' BtnOkClick overwrites it with the level of the chosen tab.
    ''' </summary>
    Public typeProduitCopie As Declarations.Location
    ''' <summary>
    ''' Typed as Object and used late-bound: BtnOkClick reads Compose on it without a cast.
    ''' </summary>
    Public ProduitCopieEnCours As Object
    ' Déclaration de l'évènement Fermer 
    Public Event Fermer As EventHandler

    ' Déclaration de l'évènement Valider 
    Public Event Valider As EventHandler

    ''' <summary>
    ''' When True, the validate and search handlers use the three tabbed lists; when False, they use
    ''' lvProduit.
    ''' </summary>
    Public creationProduit As Boolean = False
    Public modificationProduit As Boolean = False


    Public Sub New()
        InitializeComponent()
        ' The banner's Valider and Fermer clicks are handled by BtnOkClick and BtnFermerClick
        ' below.
        ucBandeauButtons.InitValiderFermer()
    End Sub

    ''' <summary>
    ''' Single-list mode: fills lvProduit for one product level and hides the tabs. Any other level
    ''' gives an empty list.
    ''' </summary>
    Public Sub ChargerListeProduit(ByVal typeProduit As Declarations.Location)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            'Chargement de la liste de produit sélectionnable en fonction du parametre  
            typeProduitCopie = typeProduit
            Dim listeProduit As Object
            Select Case typeProduitCopie
                Case Declarations.Location.ELEVEUR
                    lblChoixProduit.Text = TraitementChaines.Traduire("Choix produit eleveurs", False, False, "")
                    Dim produitVM As New ProduitViewModel
                    listeProduit = produitVM.GetListeElements(False, False, False, False)
                Case Declarations.Location.REGIONAL
                    lblChoixProduit.Text = TraitementChaines.Traduire("Choix produit client", False, False, "")
                    Dim produitRegional As New ProduitRegionalViewModel
                    listeProduit = produitRegional.GetListeElements(False, Declarations.CODE_REGION_BASE, False, False)
                Case Declarations.Location.NATIONAL
                    lblChoixProduit.Text = TraitementChaines.Traduire("Choix produit national", False, False, "")
                    Dim produitVM As New ProduitNationalViewModel
                    listeProduit = produitVM.GetListeElements(False, False, False, False)
                Case Declarations.Location.MONDIAL
                    lblChoixProduit.Text = TraitementChaines.Traduire("Choix produit mondial", False, False, "")
                    Dim produitVM As New ProduitMondialViewModel
                    listeProduit = produitVM.GetListeElements(False, False, False, False)
                Case Else
                    listeProduit = New List(Of Produit)
            End Select
            lvProduit.ItemsSource = listeProduit
            lvProduit.Visibility = Windows.Visibility.Visible
            tbProduitEleveur.Visibility = Windows.Visibility.Collapsed
            ' Switches the handlers back to lvProduit. modificationProduit is left as it was.
            creationProduit = False
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Creation mode: fills all three tabbed lists and shows the tabs instead of lvProduit. With
    ''' modif True the breeder tab is hidden and the regional tab is opened.
    ''' </summary>
    Public Sub ChargerListeProduit(Optional ByVal modif As Boolean = False)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            typeProduitCopie = Declarations.Location.REGIONAL
            lblChoixProduit.Text = "Créer un produit depuis"
            Dim allProd As Object = ProduitRegionalRepository.GetListeElementsParam(False, Declarations.CODE_REGION_BASE, True, False)
            lvProduitRegional.ItemsSource = allProd
            ' National products: not obsolete, from the base country, sorted by name.
            allProd = (From prod In Declarations.db.ProduitNational Where Not prod.Obsolete And prod.Code_pays = Declarations.CODE_PAYS_BASE Select prod).OrderBy(Function(prod) prod.Nom).ToList
            lvProduitNational.ItemsSource = allProd
            ' Breeder products: not obsolete, belonging to the base region and base technician,
            ' with an origin other than "ME" or "MC", and with an original product code set.
            ' Sorted by name.
            allProd = (From prod In Declarations.db.Produit Where Not prod.Obsolete And prod.Code_region_user = Declarations.CODE_REGION_BASE And prod.Code_user = Declarations.CODE_TECHNICIEN_BASE And prod.Origine <> "ME" And prod.Origine <> "MC" And prod.Code_produit_orig.HasValue Select prod).OrderBy(Function(prod) prod.Nom).ToList
            lvProduitEleveur.ItemsSource = allProd
            If modif Then
                tabEleveur.Visibility = Windows.Visibility.Collapsed
                ' Tab indices 0, 1 and 2 map to the breeder, regional and national lists, matching
                ' the Select Case in BtnOkClick and TxtNomTextChanged.
                tbProduitEleveur.SelectedIndex = 1
            Else
                tabEleveur.Visibility = Windows.Visibility.Visible
                tbProduitEleveur.SelectedIndex = 0
            End If
            lvProduit.Visibility = Windows.Visibility.Collapsed
            tbProduitEleveur.Visibility = Windows.Visibility.Visible
            creationProduit = True
            modificationProduit = modif
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Private Sub BtnOkClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If creationProduit Then
            Select Case tbProduitEleveur.SelectedIndex
                Case 0
                    ProduitCopieEnCours = lvProduitEleveur.SelectedItem
                    typeProduitCopie = Declarations.Location.ELEVEUR
                Case 1
                    ProduitCopieEnCours = lvProduitRegional.SelectedItem
                    typeProduitCopie = Declarations.Location.REGIONAL
                Case 2
                    ProduitCopieEnCours = lvProduitNational.SelectedItem
                    typeProduitCopie = Declarations.Location.NATIONAL
            End Select
        Else
            ProduitCopieEnCours = lvProduit.SelectedItem
        End If
        If Not IsNothing(ProduitCopieEnCours) Then
            ' Only regional and breeder sources are checked. A composed product picked from a
            ' national or global list passes.
            If typeProduitCopie = Declarations.Location.REGIONAL Or typeProduitCopie = Declarations.Location.ELEVEUR Then
                ' Users who are not region managers may not copy from a composed product. The
                ' control stays open so they can pick another.
                If Not Declarations.EST_RESPONSABLE_REGION And ProduitCopieEnCours.Compose Then
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous n'êtes pas autorisé à copier depuis un produit composé !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If
            End If
        Else
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Choisissez un produit !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If
        ' Clearing the text raises TextChanged, which exits at once on an empty string.
        txtNom.Text = ""
        RaiseEvent Valider(sender, e)
    End Sub

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim boolOk As Boolean = False
        ' Confirmation is asked only when creating. In modification or single-list mode the
        ' control closes directly, and choosing Cancel keeps it open.
        If creationProduit And Not modificationProduit Then
            If MessageBox.Show(TraitementChaines.Traduire("Si vous ne choisissez pas un produit d'origine, vous ne pourrez pas créer un produit éleveur", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.OKCancel) = Windows.MessageBoxResult.OK Then
                boolOk = True
            End If
        Else
            boolOk = True
        End If
        If boolOk Then
            txtNom.Text = ""
            RaiseEvent Fermer(sender, e)
        End If

    End Sub

    Private Sub TxtNomLostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtNom.LostFocus
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Leaving the search box empties it, so each new search starts from the first typed
        ' letter.
        txtNom.Text = ""
    End Sub

    Private Sub TxtNomTextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtNom.TextChanged
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If IsNothing(txtNom.Text) Then Exit Sub
        ' Both the typed text and the product names are upper-cased, so the prefix test ignores
        ' case. For example, typing "bl" becomes "BL" and matches a product named "Blé".
        Dim t As String = txtNom.Text.ToUpper
        If t = "" Then Exit Sub
        Dim list As Object
        ' The search follows the tab control's index when the tabs are shown, and the single list
        ' otherwise. It selects the first item whose name starts with the typed text, ignoring case.
        Select Case tbProduitEleveur.SelectedIndex
            Case 0
                list = lvProduitEleveur
            Case 1
                list = lvProduitRegional
            Case 2
                list = lvProduitNational
            Case Else
                list = Nothing
        End Select
        ' The tab control keeps its SelectedIndex while collapsed, so single-list mode must
        ' override the choice made above.
        If Not creationProduit Then list = lvProduit
        If IsNothing(list) Then Exit Sub
        If IsNothing(list.ItemsSource) Then Exit Sub
        ' Items are scanned in list order and only the first match is selected. Since the lists
        ' are sorted by name, this is normally the first name alphabetically with that prefix.
        For Each cont In DirectCast(list.ItemsSource, IEnumerable)
            If cont.Nom.ToString.ToUpper.StartsWith(t) Then
                list.SelectedItem = cont
                list.ScrollIntoView(cont)
                Exit For
            End If
        Next
    End Sub

    Private Sub LvProduitKeyDown(sender As Object, e As KeyEventArgs) Handles lvProduit.KeyDown
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' A key press in lvProduit moves focus to the search box, so the user can keep typing to
        ' search.
        txtNom.Focus()
    End Sub
End Class
