Namespace Itineraires
    ''' <summary>
    ''' The Eolia products chosen for one step of a road book, with the period, quantity and comment
    ''' of each. DataContext is the list of ProduitEoliaITK that GetItems returns for saving. While
    ''' a comment is being written the page is told through AfficherCommentaires/CacherCommentaires.
    ''' </summary>
    Public Class Efficacite

        Public Event AfficherCommentaires(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CacherCommentaires(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub New()
            InitializeComponent()
            btnFermerCommentaire.Content = TraitementChaines.Traduire("Fermer", False, False, "")
            Me.DataContext = New List(Of ProduitEoliaITK)
        End Sub

        Public Function GetItems() As List(Of ProduitEoliaITK)
            Return CType(Me.DataContext, List(Of ProduitEoliaITK))
        End Function

        ''' <summary>
        ''' One line per product chosen for the step; a product already in the list keeps what was
        ''' typed for it.
        ''' </summary>
        Public Sub Init(ByVal produits As IEnumerable, ByVal codeEtape As Integer, ByVal noBloc As Integer, ByVal itk As ITK)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim anciens As List(Of ProduitEoliaITK) = GetItems()
            Dim lignes As New List(Of ProduitEoliaITK)
            If Not IsNothing(produits) Then
                For Each produit As ProduitEolia In produits
                    Dim ligne = anciens.FirstOrDefault(Function(a) a.Code_produit_eolia = produit.Code_produit_eolia)
                    If IsNothing(ligne) Then
                        ligne = New ProduitEoliaITK With {.Code_ITK = itk.Code_itk, .Code_etape_itk = codeEtape, .No_bloc = noBloc,
                                                          .Code_produit_eolia = produit.Code_produit_eolia, .ProduitX = produit}
                    End If
                    lignes.Add(ligne)
                Next
            End If
            Me.DataContext = lignes
        End Sub

        ''' <summary>
        ''' The products saved for the road book at this step.
        ''' </summary>
        Public Sub Load(ByVal codeItk As Integer, ByVal codeEtape As Integer, ByVal noBloc As Integer, ByVal itk As ITK)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Me.DataContext = (From eo In Declarations.db.ProduitEoliaITK
                              Where eo.Code_ITK = codeItk And eo.Code_etape_itk = codeEtape _
                              And eo.Code_user = Declarations.CODE_TECHNICIEN_BASE And eo.Code_region_user = Declarations.CODE_REGION_BASE).ToList
        End Sub

        Private Sub BtnCommentaireClick(sender As Object, e As RoutedEventArgs)
            Dim ligne = CType(CType(sender, FrameworkElement).DataContext, ProduitEoliaITK)
            lblProduit.Text = If(IsNothing(ligne.ProduitX), "", ligne.ProduitX.Nom)
            popCommentaire.DataContext = ligne
            popCommentaire.IsOpen = True
            RaiseEvent AfficherCommentaires(Me, EventArgs.Empty)
        End Sub

        Private Sub BtnFermerCommentaireClick(sender As Object, e As RoutedEventArgs) Handles btnFermerCommentaire.Click
            popCommentaire.IsOpen = False
            RaiseEvent CacherCommentaires(Me, EventArgs.Empty)
        End Sub

    End Class
End Namespace
