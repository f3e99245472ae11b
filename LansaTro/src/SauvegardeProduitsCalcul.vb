''' <summary>
''' Writes a ration's computed products to the database through one ProduitCalculRepository: first
''' per calculation step, then the rationing plan, then product info, last-use dates and nutrients.
''' The caller sets RationASauvegarder, the two ration flags and TableauRationnement before calling
''' SauvegarderListeProduits. Alternative and end-of-fattening rations skip the step 7/8 blocks and
''' the plan. Every block adds the product codes it stages to _listeCodesProduitsAModifier, and the
''' final date and nutrient calls use that list.
''' </summary>
Public Class SauvegardeProduitsCalcul

    Public Property RationASauvegarder As Ration
    Public Property EstRationAlternative As Boolean
    Public Property EstRationFinEngraissement As Boolean
    Public Property TableauRationnement As TableauRationnement

    ''' <summary>
    ''' This list holds distinct product codes. It is never cleared, so a second call on the same
    ''' instance starts from the codes gathered by the first call.
    ''' </summary>
    Private _listeCodesProduitsAModifier As New List(Of Integer)

    ''' <summary>
    ''' Each block stages its rows and then submits them. A failed submit is logged,
    ''' GestionBase.DiscardInsertsAndDeletes is called and the method returns False. Otherwise it
    ''' returns True unless one of the three final calls throws.
    ''' </summary>
    Public Function SauvegarderListeProduits() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim produitCalculBase As New ProduitCalculRepository

        'NE PLUS FAIRE LA PAERTIE ETAT CALCUL AU NUTRI SAISI ET ELEVAGE SAISI (ETAPE 1)
        For Each etapeCalcul As EtapeCalcul In RationASauvegarder.ListeEtapesCalcul
            ' Numero selects the block: 7 and 8 save per CI level, and 4 to 6 save cumulated
            ' products. Any other number, for example 1, stages nothing.
            Select Case etapeCalcul.Numero
                Case 7, 8
                    GestionApplication.EcritLog(etapeCalcul.Numero)

                    ' The plain And evaluates both flags. The block runs only when both flags are
                    ' False.
                    If EstRationAlternative = False And EstRationFinEngraissement = False Then
                        GestionApplication.EcritLog("ListeNiveauCI")
                        Dim listeCodeNiveauCISauvegarde As New List(Of Integer)
                        Dim doublonPresent As Boolean = False

                        For Each niveauCI In etapeCalcul.ListeNiveauCI

                            ' A CI level code that appears twice in the same step is processed
                            ' once. The second occurrence is skipped whole and does not set
                            ' doublonPresent.
                            If Not listeCodeNiveauCISauvegarde.Contains(niveauCI.Code_niveau_CI) Then

                                Dim ListeCodeProduitCalcul As New List(Of Integer)
                                GestionApplication.EcritLog(niveauCI.Code_niveau_CI)

                                For Each produitCalcul In niveauCI.Donnees.ListeProduitCalcul
                                    ' Level -8 stages none of its products, but its code is still
                                    ' recorded in listeCodeNiveauCISauvegarde below.
                                    If niveauCI.Code_niveau_CI <> -8 Then
                                        ' Within one level, a repeated product code is staged
                                        ' once. For example, the products 12, 15, 12 stage 12 and
                                        ' 15 and set doublonPresent.
                                        If Not ListeCodeProduitCalcul.Contains(produitCalcul.Code_produit) Then
                                            produitCalculBase.AjouterProduitCalculASauvegarder(produitCalcul, Me.RationASauvegarder.Code_calcul, niveauCI.Code_niveau_CI, etapeCalcul.Code_etape_calcul, False, 0)
                                            ListeCodeProduitCalcul.Add(produitCalcul.Code_produit)
                                            GestionApplication.EcritLog(produitCalcul.Code_produit)

                                            If Not _listeCodesProduitsAModifier.Contains(produitCalcul.Code_produit) Then
                                                _listeCodesProduitsAModifier.Add(produitCalcul.Code_produit)
                                            End If
                                        Else
                                            doublonPresent = True
                                        End If
                                    End If
                                Next

                                listeCodeNiveauCISauvegarde.Add(niveauCI.Code_niveau_CI)
                            End If
                        Next

                        ' EnvoieLog runs once per step when any level had a duplicate product. The
                        ' rows are still submitted.
                        If doublonPresent Then
                            GestionApplication.EnvoieLog(False, False)
                        End If

                        Try
                            ' This submit happens before the day-range rows are staged, so a
                            ' failure here stops the method before they are staged.
                            produitCalculBase.SubmitChanges()
                        Catch ex As Exception
                            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                            GestionBase.DiscardInsertsAndDeletes()
                            Return False
                        End Try

                        'sauvegarder les nb jours pour chaque etape de repartition
                        If Not IsNothing(etapeCalcul.ListeNiveauCINbJours) AndAlso etapeCalcul.ListeNiveauCINbJours.Count > 0 Then
                            GestionApplication.EcritLog("Nb jours")
                            ' The fixed indexes 0 to 4 require at least five entries. A shorter
                            ' list throws outside any Try, so the exception leaves the method.
                            ' Each Fin is saved under position i + 1, from 1 to 5.
                            For i As Integer = 0 To 4
                                produitCalculBase.AjouterNbJoursASauvegarder(RationASauvegarder.Code_calcul, i + 1, etapeCalcul.Code_etape_calcul, etapeCalcul.ListeNiveauCINbJours(i).Fin)
                            Next

                            Try
                                produitCalculBase.SubmitChanges()
                            Catch ex As Exception
                                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                                GestionBase.DiscardInsertsAndDeletes()
                                Return False
                            End Try

                            GestionApplication.EcritLog("Tableau nb jours")
                            For j As Integer = 0 To 4
                                For Each produitCalcul In etapeCalcul.ListeNiveauCINbJours(j).Donnees.ListeProduitCalcul
                                    ' Here the level argument is the position j + 1, not a CI
                                    ' code, and the flag is True. Repeated product codes are not
                                    ' filtered in this loop.
                                    produitCalculBase.AjouterProduitCalculASauvegarder(produitCalcul, RationASauvegarder.Code_calcul, j + 1, etapeCalcul.Code_etape_calcul, True, 0)
                                    If Not _listeCodesProduitsAModifier.Contains(produitCalcul.Code_produit) Then
                                        _listeCodesProduitsAModifier.Add(produitCalcul.Code_produit)
                                    End If
                                Next
                            Next

                            Try
                                produitCalculBase.SubmitChanges()
                            Catch ex As Exception
                                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                                GestionBase.DiscardInsertsAndDeletes()
                                Return False
                            End Try
                        End If
                    End If

                Case 4, 5, 6
                    GestionApplication.EcritLog(etapeCalcul.Numero)
                    Dim niveauCI As Integer = 1
                    For Each ProduitCalcul In etapeCalcul.Donnees.ListeProduitCumulee
                        If ProduitCalcul.Code_etape_calcul = etapeCalcul.Code_etape_calcul Then
                            Dim niveau As Integer = 0
                            Select Case etapeCalcul.Numero
                                ' Only Numero 5 passes the product's own Niveau. Steps 4 and 6
                                ' assign Nothing, which gives 0 because niveau is an Integer.
                                Case 5, 5.5
                                    niveau = ProduitCalcul.Niveau
                                Case Else
                                    niveau = Nothing
                            End Select

                            produitCalculBase.AjouterProduitCalculASauvegarder(ProduitCalcul, RationASauvegarder.Code_calcul, niveau, Nothing, False, Nothing)
                            niveauCI += 1

                            If Not _listeCodesProduitsAModifier.Contains(ProduitCalcul.Code_produit) Then
                                _listeCodesProduitsAModifier.Add(ProduitCalcul.Code_produit)
                            End If
                        End If
                        ProduitCalcul.Code_calcul = RationASauvegarder.Code_calcul
                    Next

                    ' Each step from 4 to 6 submits once. A failure returns before later steps and
                    ' before the plan is staged.
                    Try
                        produitCalculBase.SubmitChanges()
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                        GestionBase.DiscardInsertsAndDeletes()
                        Return False
                    End Try
            End Select
        Next

        'Enregistrement du plan de rationnement
        GestionApplication.EcritLog("plan rationnement")
        ' When TableauRationnement is Nothing, the submit below still runs with nothing newly
        ' staged from the plan.
        If EstRationAlternative = False And EstRationFinEngraissement = False Then
            Dim ListeNiveauCIEnregistre As New List(Of Integer)
            If Not IsNothing(Me.TableauRationnement) Then
                For Each ligneRationnement In Me.TableauRationnement.ListeLignes
                    ' Only the first row for each CI level code is saved. Later rows with the same
                    ' code are skipped.
                    If Not ListeNiveauCIEnregistre.Contains(ligneRationnement.CodeNiveauCI) Then
                        Dim ListeCodeProduitCalcul As New List(Of Integer)
                        GestionApplication.EcritLog(ligneRationnement.CodeNiveauCI)
                        Dim niveauCI As Integer = 1
                        For Each ProduitCalcul In ligneRationnement.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee
                            If Not ListeCodeProduitCalcul.Contains(ProduitCalcul.Code_produit) Then
                                ' Plan rows always use step code 16. Repeated product codes within
                                ' one row are staged once.
                                produitCalculBase.AjouterProduitCalculASauvegarder(ProduitCalcul, RationASauvegarder.Code_calcul, ligneRationnement.CodeNiveauCI, 16, False, 0)
                                ListeCodeProduitCalcul.Add(ProduitCalcul.Code_produit)
                                GestionApplication.EcritLog(ProduitCalcul.Code_produit)
                                If Not _listeCodesProduitsAModifier.Contains(ProduitCalcul.Code_produit) Then
                                    _listeCodesProduitsAModifier.Add(ProduitCalcul.Code_produit)
                                End If

                                niveauCI += 1
                            End If
                        Next

                        ListeNiveauCIEnregistre.Add(ligneRationnement.CodeNiveauCI)
                    End If
                Next
            End If

            Try
                produitCalculBase.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
                Return False
            End Try
        End If

        Stopwatch.ShowTimer()

        produitCalculBase.SauvegarderProduitCalculInfo(Me.RationASauvegarder.ListeProduitCalculInfo, Me.RationASauvegarder.Code_calcul)

        GestionApplication.EcritLog("Date derniere utilisation")
        ' This call must follow all the staging blocks, because it uses the codes gathered from
        ' every one of them.
        produitCalculBase.SauvegarderDateModifProduit(_listeCodesProduitsAModifier)

        GestionApplication.EcritLog("NutrimentProduitCalcul")
        produitCalculBase.SauvegarderNutriments(Me.RationASauvegarder.ListeNutrimentsEnCours, _listeCodesProduitsAModifier, Me.RationASauvegarder.Code_calcul)

        Return True
    End Function
End Class
