Public MustInherit Class ExportProduitOptimisation

    Friend produit As Produits.Model.ICompatibiliteProduit
    Friend fileExcel As String
    Friend cdcACalculer As EvremexCDC
    Friend model As CDCEleveurModel
    Friend destinationPath As String = REP_TEMP & "Optimisation/"
    Friend destinationFileName As String
    Friend listeMP As List(Of ProduitCommun)


    Public MustOverride Function ExtraireCDC(produit As Produits.Model.ICompatibiliteProduit, Optional cdcACalculer As EvremexCDC = Nothing, Optional ouverture As Boolean = True, Optional cdcModel As CDCEleveurModel = Nothing) As String


    ''' <summary>
    ''' Prépare la liste des matières premieres
    ''' Éliminer les produits à 0 kg (les autres se recalculent car ds marge de MR ou marge de précision)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RemplirListeMP()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim count As Integer = 0
        Dim listeProduitAjouteManuellement As New List(Of Integer)
        Dim quantiteTotaleProduitAjouteManuellement As Single = 0

        ' Rebuilt on every call so repeated calls do not accumulate entries. If ListeMP is
        ' Nothing, the list stays empty.
        listeMP = New System.Collections.Generic.List(Of ProduitCommun)
        ' première boucle pour compter les matieres premieres
        ' qui sont utilisées par le calcul
        If Not IsNothing(cdcACalculer.ListeMP) Then

            For Each produitX As ProduitRegional In cdcACalculer.ListeMP
                If produitX.CoeffMB > 0 Then
                    count += 1
                    ' This list holds the codes of the formula materials with a positive CoeffMB.
                    ' Later loops use it to tell formula materials from the other selected
                    ' products.
                    listeProduitAjouteManuellement.Add(produitX.Code)
                End If
            Next

            ' Ajout du nombre de produits ajoutés manuellement (avec quantite <> 0)
            For Each produit As EvremexCDCProduit In cdcACalculer.ListeAllProduitsLocal
                If produit.Etat.EstSelectionne Then
                    If Not (listeProduitAjouteManuellement.Contains(produit.Code)) Then
                        count += 1
                    End If
                    quantiteTotaleProduitAjouteManuellement += produit.Quantite
                End If
            Next

            ' initialisation de la quantité totale indicatif
            Dim QuantiteTotale As Single = cdcACalculer.PosologieInitial

            ' Ajout des produits issus de la formule avec la bonne quantité
            For Each produitX As ProduitRegional In cdcACalculer.ListeMP
                If produitX.CoeffMB > 0 Then
                    ' Calculer total pourcent restant à calculer
                    Dim TotalPourcent As Single = ((QuantiteTotale - quantiteTotaleProduitAjouteManuellement) * produitX.CoeffMB / QuantiteTotale) * 100

                    ' Modifier le pourcentage pour tenir en compte du produit le + nutritif au dégradé
                    For Each produitManuel As EvremexCDCProduit In cdcACalculer.ListeAllProduitsLocal

                        ' On ajoute la quantite des produits "remontés" mais que l'on retrouve dans la liste
                        ' des autres produits
                        If produitManuel.Code = produitX.Code AndAlso produitManuel.Etat.EstSelectionne Then
                            ' A selected product with the same code and Quantite 100 adds 10,
                            ' giving 50.
                            TotalPourcent += 100 * (produitManuel.Quantite / QuantiteTotale)
                        End If
                    Next

                    Dim ajout As ProduitRegional = produitX.Clone
                    ajout.CoeffMB = TotalPourcent
                    listeMP.Add(ajout)
                End If
            Next

            ' Ajout des produits ajoutés "manuellement"
            For Each produitAutre As EvremexCDCProduit In cdcACalculer.ListeAllProduitsLocal
                If produitAutre.Etat.EstSelectionne Then

                    ' Codes already taken from the formula are skipped so each material appears
                    ' only once.
                    If Not (listeProduitAjouteManuellement.Contains(produitAutre.Code)) Then
                        ' - Sinon c'est un produit ajouté manuellement
                        ' Ajout du produit manuellement à la liste
                        ' Calculer le pourcentage
                        Dim TotalPourcent As Single = 100 * (produitAutre.Quantite / QuantiteTotale)
                        Dim ajout As Produit = produitAutre.ProduitX.Clone
                        ajout.CoeffMB = TotalPourcent
                        listeMP.Add(ajout)
                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>The product's formulation lines, as the formula export writes them, under the name of this CDC.</summary>
    Friend Function ExtraireProduit(produitCompose As Produits.Model.ICompatibiliteProduit, cdc As EvremexCDC, Optional ouverture As Boolean = True) As List(Of String)
        Return New Evremex.Model.ExportProduitOptimisationLibra().ExtraireProduit(produitCompose, New Evremex.DAO.EvremexRecetteParametres With {.Nom = cdc.Nom}, ouverture)
    End Function

End Class
