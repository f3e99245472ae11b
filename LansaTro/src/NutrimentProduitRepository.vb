Imports System.Reflection

''' <summary>
''' Reads the nutrient rows of the farmer products (NUTRIMENT_PRODUIT). A product is known by its
''' code, user and region; a negative user or region means the base technician or region.
''' </summary>
Public Class NutrimentProduitRepository

    Private Const CODE_MATIERE_SECHE As Integer = 1

    Private Shared Sub CompleterCodes(ByRef codeUser As Integer, ByRef codeRegion As Integer)
        If codeUser < 0 Then codeUser = CODE_TECHNICIEN_BASE
        If codeRegion < 0 Then codeRegion = CODE_REGION_BASE
    End Sub

    Public Shared Function GetListeElements() As List(Of NutrimentProduit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Return db.NutrimentProduit.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of NutrimentProduit)
        End Try
    End Function

    ''' <summary>The rows of the base technician's products.</summary>
    Public Shared Function GetListeElementsTechnicienEnCours() As List(Of NutrimentProduit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Return (From n In db.NutrimentProduit
                    Where n.Code_user = CODE_TECHNICIEN_BASE And n.Code_region_user = CODE_REGION_BASE
                    Select n).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of NutrimentProduit)
        End Try
    End Function

    ''' <summary>The base technician's rows that are not deleted locally.</summary>
    Public Shared Function GetListeElementsActives() As List(Of NutrimentProduit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Return (From n In db.NutrimentProduit
                    Where n.Code_user = CODE_TECHNICIEN_BASE And n.Code_region_user = CODE_REGION_BASE And
                          (Not n.Statut.HasValue OrElse n.Statut.Value <> STATUT_LOCAL_SUPPRIME)
                    Select n).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of NutrimentProduit)
        End Try
    End Function

    Public Shared Function GetListeElementsProduit(ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer) As List(Of NutrimentProduit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        CompleterCodes(codeUser, codeRegion)
        Try
            Return (From n In db.NutrimentProduit
                    Where n.Code_produit = codeProduit And n.Code_user = codeUser And n.Code_region_user = codeRegion
                    Select n).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of NutrimentProduit)
        End Try
    End Function

    ''' <summary>The base technician's rows of the given products, in one query.</summary>
    Public Shared Function GetListeNutrimentsProduits(ByVal listeCodesProduits As List(Of Integer)) As List(Of NutrimentProduit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Return (From n In db.NutrimentProduit
                    Where listeCodesProduits.Contains(n.Code_produit) And n.Code_user = CODE_TECHNICIEN_BASE And n.Code_region_user = CODE_REGION_BASE
                    Select n).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of NutrimentProduit)
        End Try
    End Function

    Public Shared Function GetListeNutrimentsProduitTable(ByVal listeCodesProduits As List(Of Integer)) As List(Of NutrimentProduit)
        Return GetListeNutrimentsProduits(listeCodesProduits)
    End Function

    ''' <summary>The base technician's row of this nutrient of the product, or Nothing.</summary>
    Public Shared Function GetElement(ByVal codeProduit As Integer, ByVal codeNutriment As Integer) As NutrimentProduit
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Return (From n In db.NutrimentProduit
                    Where n.Code_produit = codeProduit And n.Code_nutriment = codeNutriment And
                          n.Code_user = CODE_TECHNICIEN_BASE And n.Code_region_user = CODE_REGION_BASE
                    Select n).FirstOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The product's dry matter (nutrient 1), in %. 100 when the product has none or it cannot be
    ''' read, as for the national products.
    ''' </summary>
    Public Shared Function RenvoieMSProduit(ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer) As Single
        Dim ms = (From n In GetListeElementsProduit(codeProduit, codeUser, codeRegion)
                  Where n.Code_nutriment = CODE_MATIERE_SECHE AndAlso n.Valeur.HasValue
                  Select n.Valeur.Value).ToList
        If ms.Count = 0 Then Return 100
        Return ms.Last
    End Function

    ''' <summary>Queues the deletion of every nutrient row of the product; the caller submits.</summary>
    Public Shared Sub DeleteElement(ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        CompleterCodes(codeUser, codeRegion)
        db.NutrimentProduit.DeleteAllOnSubmit(From n In db.NutrimentProduit
                                              Where n.Code_produit = codeProduit And n.Code_user = codeUser And n.Code_region_user = codeRegion
                                              Select n)
    End Sub

    ''' <summary>Replaces the product's nutrient rows in the local base by the given ones.</summary>
    Public Shared Sub SauvegarderNutrimentsLocal(listeNutriments As List(Of NutrimentProduit), produit As Produit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        DeleteElement(produit.CodeProduit, produit.CodeUser, produit.CodeRegion)
        db.SubmitChanges()
        ProduitRepository.AjouterNutrimentsProduit(listeNutriments)
    End Sub
    ''' <summary>
    ''' Replaces the product's nutrient rows with the shown rows that have a value, as the regional
    ''' product screen does; the previous value is taken from the snapshot nutrimentsSource. The
    ''' list is the product's NutrimentProduit rows or a ration's NutrimentsRationEnCours rows.
    ''' </summary>
    Public Shared Sub SauvegarderNutriments(ByVal listeNutriments As Object, ByVal produit As Produit, ByVal nutrimentsSource As List(Of NutrimentProduit))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim nutListe As New List(Of NutrimentProduit)
        For Each nut In listeNutriments
            If nut.Etat.Visible = Visibility.Visible AndAlso Not IsNothing(nut.Valeur) Then
                Dim codeNutriment As Integer = nut.Code_nutriment
                Dim nutSource = If(IsNothing(nutrimentsSource), Nothing, (From np In nutrimentsSource Where np.Code_nutriment = codeNutriment).SingleOrDefault)
                nutListe.Add(New NutrimentProduit With {.Code_produit = produit.Code_produit, .Code_user = produit.Code_user, .Code_region_user = produit.Code_region_user,
                                                        .Code_nutriment = codeNutriment, .Valeur = nut.Valeur, .Ms = nut.Ms, .Gere_par = nut.Gere_par,
                                                        .Valeur_precedente = If(IsNothing(nutSource), Nothing, nutSource.Valeur), .Statut = 1})
            End If
        Next
        db.NutrimentProduit.DeleteAllOnSubmit(From np In db.NutrimentProduit Where np.Code_produit = produit.Code_produit And np.Code_user = produit.Code_user And np.Code_region_user = produit.Code_region_user)
        db.SubmitChanges()
        db.NutrimentProduit.InsertAllOnSubmit(nutListe)
        db.SubmitChanges()
    End Sub

End Class
