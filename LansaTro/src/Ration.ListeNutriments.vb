' Rebuilds the per-product nutrient entries of the ration in ListeNutrimentsEnCours and
' ListeNutrimentsSansMinerauxCalcul for every product in ListeAllProduits. Values come from
' calculation-specific rows in db.NutrimentProduitCalcul when any exist for the product, and
' otherwise from the product's base nutrient rows. Nutrient types are walked in ascending code
' order. An entry already present for a product and type is refreshed in place; a missing one is
' created and appended to both lists. ChargerListeNutrimentsEtape runs last, so it sees the
' completed lists.
Imports Torvoro.Outillage
Imports System.Data.SqlClient

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    Public Sub ChargerListeNutriments(ByVal donneesEnCours As DonneesCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Writes seconds and milliseconds as a timing mark, paired with the one written just
        ' before ChargerListeNutrimentsEtape.
        EcritLog(Now.Second & ":" & Now.Millisecond)

        Dim valeurMS As Single
        Dim LstNutrimentsCumules As New List(Of NutrimentsRationEnCours)
        Dim LstNutrimentsSansMinerauxCalculCumules As New List(Of NutrimentsRationEnCours)

        ' Both lists are created only when absent, so existing entries survive and repeated calls
        ' update them rather than starting over.
        If IsNothing(ListeNutrimentsEnCours) Then
            ListeNutrimentsEnCours = New List(Of NutrimentsRationEnCours)
        End If

        If IsNothing(ListeNutrimentsSansMinerauxCalcul) Then
            ListeNutrimentsSansMinerauxCalcul = New List(Of NutrimentsRationEnCours)
        End If

        ' The product codes restrict both nutrient queries to the products of this ration.
        Dim listeCodesProduits As New List(Of Integer)

        For Each item As Produit In ListeAllProduits
            listeCodesProduits.Add(item.Code_produit)
        Next

        Dim typeNutriment As List(Of Nutriment) = NutrimentModel.GetListeElements(False)

        Dim listeTypeNutriments As List(Of Integer)

        ' The sorted codes set the order in which a product's entries are visited and created.
        listeTypeNutriments = (From source In typeNutriment Select source.Code_nutriment).OrderBy(Function(Code_nutriment) Code_nutriment).ToList

        Dim qNutrimentsCalcul As List(Of NutrimentProduitCalcul)

        ' Calculation-specific values are read only when EffacerNutrimentsCalcul is False and a
        ' calculation code is set; otherwise qNutrimentsCalcul is Nothing and every product falls
        ' back to its base rows.
        If Not EffacerNutrimentsCalcul And Code_calcul <> 0 Then
            qNutrimentsCalcul = (From nut In db.NutrimentProduitCalcul Where listeCodesProduits.Contains(nut.Code_produit) And nut.Code_calcul = Me.Code_calcul And nut.Code_user = Declarations.CODE_TECHNICIEN_BASE And nut.Code_region_user = Declarations.CODE_REGION_BASE Select nut).ToList()
        Else
            qNutrimentsCalcul = Nothing
        End If

        Dim qNutriments As List(Of NutrimentProduit) = NutrimentProduitRepository.GetListeNutrimentsProduits(listeCodesProduits)


        For Each produitEnCours As Produit In ListeAllProduits 'attention pour l'instant pas admixture,

            Dim qTemp As IList
            Dim qTemp2 As IList
            Dim Code_produit_En_Cours As Integer = produitEnCours.Code_produit
            Dim qNut As List(Of NutrimentProduitCalcul) = Nothing
            Dim ArchiveTemp As Boolean = False
            Dim mstrouve As Boolean = False
            valeurMS = 0

            Dim qDetailArch As New List(Of NutrimentProduit)

            ' Linear filter of the base rows for the current product, repeated once per product.
            For Each item In qNutriments
                If item.Code_produit = Code_produit_En_Cours Then
                    qDetailArch.Add(item)
                End If
            Next

            ' Calculation rows win only for products that have at least one; a product without any
            ' uses its base rows even when other products use calculation rows.
            If Not IsNothing(qNutrimentsCalcul) AndAlso qNutrimentsCalcul.Count > 0 Then
                'VERSION SANS RECOPIE
                qNut = (From nut In qNutrimentsCalcul Where nut.Code_produit = Code_produit_En_Cours Select nut).ToList
                If qNut.Count = 0 Then
                    qTemp = qDetailArch
                    qTemp2 = qDetailArch
                Else
                    ' Both branches select the same lists; the only difference is that ArchiveTemp
                    ' becomes True when Archive is False.
                    If Archive Then
                        qTemp = qNut
                        qTemp2 = qNut
                    Else
                        qTemp = qNut
                        qTemp2 = qNut
                        ArchiveTemp = True
                    End If

                End If

                ' valeurMS takes the value of the first row whose code is CodesNutriments.MS.
                For i As Integer = 0 To qTemp2.Count - 1
                    If qTemp2(i).Code_nutriment = Declarations.CodesNutriments.MS Then
                        valeurMS = qTemp2(i).Valeur
                        mstrouve = True
                        Exit For
                    End If
                Next

            Else
                qTemp = qDetailArch
                qTemp2 = qTemp
                ' In the base-row path, valeurMS comes from the first row with nutrient code 1.
                For i As Integer = 0 To qDetailArch.Count - 1
                    If qDetailArch(i).Code_nutriment = 1 Then
                        valeurMS = qDetailArch(i).Valeur
                        mstrouve = True
                        Exit For
                    End If
                Next
            End If

            ' With no such value found, the product's MB and MS quantities in the current step's
            ' cumulated product list are set to zero.
            If Not mstrouve Then
                Dim produitCal = (From pro In EtapeEnCours.Donnees.ListeProduitCumulee Where pro.Code_produit = produitEnCours.Code_produit Select pro).ToList()


                For Each item In produitCal
                    item.Quantite_MB = 0
                    item.Quantite_MS = 0
                Next

            End If

            For Each item In listeTypeNutriments
                ' Typed as Object because qTemp holds either NutrimentProduit or
                ' NutrimentProduitCalcul rows, so its members below are resolved late-bound.
                Dim nutrimentEnCours As Object = Nothing
                Dim trouve As Boolean = False

                For Each item2 In qTemp
                    If item2.Code_nutriment = item Then
                        nutrimentEnCours = item2
                        trouve = True
                        Exit For
                    End If
                Next

                If Not trouve Then
                    If ArchiveTemp Then
                        For Each item2 In qTemp2
                            If item2.Code_nutriment = item Then
                                nutrimentEnCours = item2
                                trouve = True
                                Exit For
                            End If
                        Next
                    End If
                End If


                ' A nutrient type with no row for this product creates no entry.
                If Not trouve Then
                    Continue For
                Else

                    Dim nutEnCours As NutrimentsRationEnCours = Nothing
                    Dim i As Integer

                    ' Linear search on the pair (product, nutrient). When the MS entry already
                    ' exists, its stored value replaces valeurMS, so types visited after MS in the
                    ' sorted order receive that stored value.
                    For i = 0 To ListeNutrimentsEnCours.Count - 1

                        If ListeNutrimentsEnCours(i).Code_produit = Code_produit_En_Cours And ListeNutrimentsEnCours(i).Code_nutriment = item Then
                            nutEnCours = ListeNutrimentsEnCours(i)
                            If item = Declarations.CodesNutriments.MS Then
                                valeurMS = nutEnCours.Valeur
                            End If
                            Exit For
                        End If

                    Next


                    If IsNothing(nutEnCours) Then

                        ' Only when the rows come from the calculation and Archive is False: the
                        ' row's Valeur is overwritten with the matching calculation row's value,
                        ' unless that value is Nothing.
                        If Not IsNothing(qNut) And ArchiveTemp And Not Archive Then
                            For j As Integer = 0 To qNut.Count - 1

                                If qNut(j).Code_nutriment = item Then
                                    If Not IsNothing(qNut(j).Valeur) Then
                                        nutrimentEnCours.Valeur = qNut(j).Valeur
                                    End If
                                    Exit For
                                End If
                            Next
                        End If

                        ' A new entry is stamped with the base region and technician codes, like
                        ' the rows queried above.
                        Dim sNut As New NutrimentsRationEnCours

                        sNut.Code_nutriment = nutrimentEnCours.Code_nutriment
                        sNut.Code_produit = nutrimentEnCours.Code_produit
                        sNut.Code_region_user = Declarations.CODE_REGION_BASE
                        sNut.Code_user = Declarations.CODE_TECHNICIEN_BASE
                        sNut.Ms = nutrimentEnCours.Ms
                        sNut.ValeurMSProduit = valeurMS
                        sNut.Valeur = nutrimentEnCours.Valeur
                        nutEnCours = sNut
                        ' NutrimentX is reused from the source row when it is loaded; otherwise it
                        ' is fetched by nutrient code.
                        If Not IsNothing(nutrimentEnCours.NutrimentX) Then
                            nutEnCours.NutrimentX = nutrimentEnCours.NutrimentX
                        Else
                            nutEnCours.NutrimentX = NutrimentRepository.GetElementByCode(nutEnCours.Code_nutriment)
                        End If

                        nutEnCours.Code_calcul = Me.Code_calcul

                        nutEnCours.ProduitX = produitEnCours

                        ' The same object goes into both lists, so a later change made through
                        ' either list shows in both.
                        ListeNutrimentsEnCours.Add(nutEnCours)
                        ListeNutrimentsSansMinerauxCalcul.Add(nutEnCours)
                    Else

                        ' Exit For left i on the matching index, which the assignment below relies
                        ' on.
                        nutEnCours.Code_calcul = Me.Code_calcul
                        nutEnCours.ProduitX = produitEnCours

                        nutEnCours.ValeurMSProduit = valeurMS

                        ListeNutrimentsEnCours(i) = nutEnCours

                        ' For products whose category code is 8, the second list is not searched
                        ' again for a replacement.
                        If nutEnCours.ProduitX.Code_categorie <> 8 Then
                            For i = 0 To ListeNutrimentsSansMinerauxCalcul.Count - 1

                                If ListeNutrimentsSansMinerauxCalcul(i).Code_produit = Code_produit_En_Cours And ListeNutrimentsSansMinerauxCalcul(i).Code_nutriment = item Then
                                    ListeNutrimentsSansMinerauxCalcul(i) = nutEnCours
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Next


        ' Drops the reference to the base rows once all products have been processed.
        qNutriments = Nothing

        EcritLog(Now.Second & ":" & Now.Millisecond)
        ' Runs only after both lists are complete for every product.
        ChargerListeNutrimentsEtape(donneesEnCours)
    End Sub

End Class
