''' <summary>
''' Builds the ration table for a chosen calculation. It first collects the product codes linked to
''' that calculation, filtered on the base technician and region codes. It then pairs each of those
''' products with its quantity row for the same calculation. A missing calculation or any query
''' error yields Nothing rather than a list.
''' </summary>
Public Class VacheLaitiereViewModel
    Inherits ITKViewModel

#Region "Chargement ration tarie"


    ''' <summary>
    ''' Remplir tableau en fonction des produit de la ration choisie
    ''' </summary>
    ''' <param name="calculChoisi"></param>
    ''' <remarks></remarks>
    Public Function RemplirTableauTarie(ByVal calculChoisi As Calcul) As List(Of TableauRation)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If Not IsNothing(calculChoisi) Then
            Try
                ' The codes are materialised with ToList first so that the second query can test
                ' membership with Contains.
                Dim listeCodesProduits = (From calProd In db.ProduitCalcul _
                             Where calProd.Code_calcul = calculChoisi.Code_calcul _
                             AndAlso
                            calProd.Code_user = CODE_TECHNICIEN_BASE _
                            AndAlso
                            calProd.Code_region_user = CODE_REGION_BASE
                    Select calProd.Code_produit).ToList()

                ' DefaultIfEmpty makes the quantity join an outer join, so a product with no
                ' quantity row for this calculation still appears. A product with two such rows
                ' appears twice.
                Dim liste = (From prod In db.Produit _
                             Where
                             listeCodesProduits.Contains(prod.Code_produit) _
                             AndAlso
                            prod.Code_user = CODE_TECHNICIEN_BASE _
                            AndAlso
                            prod.Code_region_user = CODE_REGION_BASE
                    From cal1 In db.QuantiteCalcul.Where(Function(cal1) cal1.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                                             cal1.Code_region_user = CODE_REGION_BASE AndAlso
                                                             cal1.Code_produit = prod.Code_produit AndAlso
                                                             Not IsNothing(calculChoisi) AndAlso
                                  cal1.Code_calcul = calculChoisi.Code_calcul).DefaultIfEmpty()
                    Select New TableauRation With {.Code_produit = prod.Code_produit,
                                    .Produit = prod,
                                    .Quantite1 = cal1.Quantite_MB}).Distinct.ToList()

                Return liste
            Catch ex As Exception
                ' The error is only logged. Callers must therefore handle Nothing as well as an
                ' empty list.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                Return Nothing
            End Try
        Else
            Return Nothing
        End If

    End Function

#End Region

End Class
