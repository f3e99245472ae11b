' A selection list that loads either products or itineraries (ITK) from the database and returns
' the one the user picks. Each Load method sets IsITK and fills lsAjouter, so one of them must be
' called before validation for the cast in BtnValiderClick to match the items shown. The Validate
' button, or a double-click on an item, stores the selection in resultatITK or resultatProduit and
' raises Valider; the Close button raises Fermer.
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports LansaTro.TraitementChaines
Imports LansaTro.Declarations
Imports System.Security.Cryptography
Imports System.Linq.Expressions
Imports System.Windows.Input
Imports System.Windows.Media
Imports LansaTro.Logger

Namespace Itineraires
Public Class ListeAjouter

  Public NoTableau As Integer
  ''' <summary>
  ''' Chooses which result field BtnValiderClick fills; only LoadListITK sets it to True.
  ''' </summary>
  Private IsITK As Boolean
  Private parentITK As ITK

  Public Event Fermer As EventHandler
  Public Event Valider As EventHandler
  ''' <summary>
  ''' Neither result field is cleared on reload, so after a new validation the other field can still
  ''' hold an earlier pick.
  ''' </summary>
  Public resultatITK As ITK
  Public resultatProduit As Produit
  ''' <summary>
  ''' Stored for callers by LoadListProduitsCalcul and not read again here.
  ''' </summary>
  Public champChoixProduit As Integer


  Sub New()

    ' Cet appel est requis par le concepteur.
    InitializeComponent()

    ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
    ucBandeauButtons.InitValiderFermer()

  End Sub

  ''' <summary>
  ''' Lists products owned by this breeder or shared (Code_eleveur 0) that are not status 3 and not
  ''' obsolete, sorted by name. Step 5 keeps every category except 3, 4, 5, 8 and 10, while other
  ''' steps keep only 8 and 9. For example, a category 9 product appears in both cases, and a
  ''' category 1 product only at step 5. When produit is given, its own code is also excluded.
  ''' </summary>
  Public Sub LoadListProduitsCalcul(ByVal codeEleveur As Integer, ByVal champ As Integer, Optional ByVal produit As ProduitCalcul = Nothing, Optional ByVal noEtape As Integer = 0)

    Dim qryTri As IQueryable(Of Produit)
    Dim result As List(Of Produit)
    EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

    champChoixProduit = champ
    IsITK = False

    '*****************************
    'Récupération des produits
    '*****************************
    If noEtape = 5 Then
      If IsNothing(produit) = False Then
        qryTri = From prod In db.Produit Where ((prod.Code_eleveur = codeEleveur Or prod.Code_eleveur = 0) And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE And prod.Code_produit <> produit.Code_produit) And Not {3, 4, 5, 8, 10}.Contains(prod.Code_categorie) And prod.Statut <> 3 And prod.Obsolete = False Select prod Order By prod.Nom
        result = qryTri.ToList
      Else
        qryTri = From prod In db.Produit Where ((prod.Code_eleveur = codeEleveur Or prod.Code_eleveur = 0) And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE) And Not {3, 4, 5, 8, 10}.Contains(prod.Code_categorie) And prod.Statut <> 3 And prod.Obsolete = False Select prod Order By prod.Nom
        result = qryTri.ToList
      End If
    Else
      If IsNothing(produit) = False Then
        qryTri = From prod In db.Produit Where ((prod.Code_eleveur = codeEleveur Or prod.Code_eleveur = 0) And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE And prod.Code_produit <> produit.Code_produit) And {8, 9}.Contains(prod.Code_categorie) And prod.Statut <> 3 And prod.Obsolete = False Select prod Order By prod.Nom
        result = qryTri.ToList
      Else
        qryTri = From prod In db.Produit Where ((prod.Code_eleveur = codeEleveur Or prod.Code_eleveur = 0) And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE) And {8, 9}.Contains(prod.Code_categorie) And prod.Statut <> 3 And prod.Obsolete = False Select prod Order By prod.Nom
        result = qryTri.ToList
      End If
    End If

    lsAjouter.ItemsSource = result

  End Sub

  ''' <summary>
  ''' Each element of listeInitial is read late-bound, so it must expose Code_produit. parametreITK
  ''' must not be Nothing because the query dereferences it. The query stays deferred and runs when
  ''' the list enumerates it.
  ''' </summary>
  Public Sub LoadListProduits(ByVal tableau As Integer, ByVal parametreITK As ITK, ByVal listeInitial As IEnumerable)

    Dim qry As IOrderedQueryable(Of Produit)
    Dim qryTri As IQueryable(Of Produit)
    Dim listExclusion As New List(Of Integer)
    EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

    '**************************************
    'Liste des produits déja utilisés
    '**************************************
    If IsNothing(listeInitial) = False Then
      For Each element In listeInitial
        listExclusion.Add(CInt(element.Code_produit))
      Next
    End If

    '*****************************
    'Récupération des produits
    '*****************************
    IsITK = False
    NoTableau = tableau
    parentITK = parametreITK
    qryTri = From prod In db.Produit Where (prod.Code_eleveur = parentITK.Code_eleveur Or prod.Code_eleveur = 0) And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE And Not listExclusion.Contains(prod.Code_produit) Select prod Order By prod.Nom Distinct
    ' Distinct does not guarantee order, so the rows are sorted by name again here.
    qry = From x In qryTri Order By x.Nom

    lsAjouter.ItemsSource = qry

  End Sub

  Public Sub LoadListITK(ByVal parametreITK As ITK)

    Dim qry As IOrderedQueryable(Of ITK)
    EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

    '*****************************
    'Récupération des ITK
    '*****************************
    IsITK = True
    parentITK = parametreITK
    ' Only ITKs of the same type and breeder as parametreITK are listed, oldest creation date
    ' first.
    qry = From rb In db.ITK Where (rb.Code_type_itk = parentITK.Code_type_itk And rb.Code_eleveur = parentITK.Code_eleveur) And (rb.Code_user = CODE_TECHNICIEN_BASE And rb.Code_region_user = CODE_REGION_BASE) Select rb Order By rb.Date_creation

    '****************************
    'Test si ITK dispo
    '****************************
    If qry.ToList.Count = 0 Then
      Me.Visibility = Visibility.Collapsed
      MessageBox.Show(Traduire("Aucun Road Book n'est pas encore disponible pour être copié!", False, False, ""), NOM_APPLI_AFFICHAGE)
      BtnFermerClick(Me, New RoutedEventArgs)
    End If

    lsAjouter.ItemsSource = qry

  End Sub

  Private Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
    EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

    ' With nothing selected, no result is stored and Valider is not raised.
    If IsNothing(lsAjouter.SelectedItem) = True Then Exit Sub

    If IsITK = True Then
      resultatITK = CType(lsAjouter.SelectedItem, ITK)
    Else
      resultatProduit = CType(lsAjouter.SelectedItem, Produit)
    End If
    RaiseEvent Valider(sender, e)
  End Sub

  Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
    EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

    RaiseEvent Fermer(sender, e)
  End Sub

  Private Sub LsAjouterMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lsAjouter.MouseDoubleClick
    Dim hititem As Object
    EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

    If IsNothing(lsAjouter.SelectedItem) = True Then Exit Sub

    hititem = VisualTreeHelper.GetParent(CType(e.OriginalSource, DependencyObject))
    ' Validation only happens when the clicked element's visual parent is exactly a
    ' ContentPresenter, since GetType rules out subclasses. Double-clicks elsewhere are ignored
    ' even if an item is selected.
    If TypeOf (hititem) Is ContentPresenter AndAlso hititem.GetType() Is GetType(ContentPresenter) Then
      ' Valider handlers receive the list as sender and empty RoutedEventArgs instead of the mouse
      ' arguments.
      BtnValiderClick(sender, New RoutedEventArgs)
    End If

  End Sub

End Class
End Namespace
