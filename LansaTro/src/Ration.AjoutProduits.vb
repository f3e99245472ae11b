' Manages which products make up a calculation step of a ration and which helper records they
' share. AjouterProduitCalcul turns a list of selected products into ProduitCalcul entries, then
' RafrachitListeProduitCalculInfo prunes the shared ListeProduitCalculInfo to match. Both of these
' rely on EtapeEnCours being set. Other members load the end-of-fattening ration, decide nutrient
' display order and visibility, find steps by number, and react to view-model events. The
' ChargementCalcul flag separates loading saved data from user edits.
Imports System.Data.Objects
Imports System.Reflection
Imports System.Windows

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    ''' <summary>
    ''' While RationFinEngraissement.ChargementCalcul is true, saved content is loaded before step 4
    ''' recalculates, and the nutrient list is loaded afterwards. The flag is cleared at the end, so
    ''' a later call skips both loads and only reruns InitialiserEtape4.
    ''' </summary>
    Public Sub InitRationFinEngraissementSauvegarde()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        InitRationFinEngraissementSauveragde()
        If RationFinEngraissement.ChargementCalcul Then
            RationFinEngraissement.ChargerContenuRation()
        End If
        InitialiserEtape4(True, RationFinEngraissement)
        If RationFinEngraissement.ChargementCalcul Then
            RationFinEngraissement.ChargerListeNutrimentsRationFinEngraissement()
        End If

        RationFinEngraissement.ChargementCalcul = False

    End Sub
    ''' <summary>
    ''' Loads corrections, indicators and economic indicators on the given ration, then calls
    ''' RecalculeTout last so the recalculation sees all three lists. The ration argument must be
    ''' supplied: with its Nothing default, the first call fails.
    ''' </summary>
    Private Sub InitialiserEtape4(Optional planRationnement As Boolean = False, Optional ration As Ration = Nothing)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim dateInit = False

        dateInit = True

        ration.ChargerListeCorrections()

        ration.ChargerListeIndicateurs()

        ration.ChargerListeIndicateursEconomiques()
        ration.RecalculeTout()

    End Sub
    ''' <summary>
    ''' Returns True only when every check passes: the service is available, the breeder has
    ''' Projet_data, a production is set and its code is in RenvoieCodesProductionProjetData, and
    ''' either Icownic mode is on or the breeder has a non-empty Code_gescom. For example,
    ''' production code 5 gives False.
    ''' </summary>
    Public Function AfficheProjetData() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Liste des productions où l'on affiche les produits projet pour un calcul classique
        If TechnicienModel.CanopeDisponible() = False Then Return False

        If EleveurX.Projet_data <> True Then Return False
        If IsNothing(ProductionX) Then Return False
        If (RenvoieCodesProductionProjetData().Contains(ProductionX.Code_production) = False) Then Return False

        If GestionInterfaces.ApplicationJalveLio.Icownic = False Then
            If EleveurX.Code_gescom = "" Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds a new list on each call, so a caller that changes it does not affect later callers.
    ''' </summary>
    Public Shared Function RenvoieCodesProductionProjetData() As List(Of Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Return New List(Of Integer)() From {2, 3, 4, 51}
    End Function
    ''' <summary>
    ''' Maps listeResultats, in order, to ProduitCalcul entries. It reuses the existing entry with
    ''' the same product and group, or else creates one. The returned list holds only the products
    ''' in listeResultats, with Numero_ordre following their position. Entries in
    ''' listeProduitsCalcul that are not matched are simply left out.
    ''' </summary>
    Public Function AjouterProduitCalcul(listeResultats As List(Of ProduitExtended), listeCodesRation As List(Of Integer), listeProduitsCalcul As List(Of ProduitCalcul)) As List(Of ProduitCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim listeProduitsCalcul1 As New List(Of ProduitCalcul)
        Dim i As Integer = 0
        Dim listeCodesGroupeProduit As New List(Of Integer)
        For Each produit In listeResultats
            Dim code_produit = produit.Produit.Code_produit
            Dim code_groupe_produit = produit.Code_groupe_produit
            Dim ProduitCalculEnCour As ProduitCalcul = Nothing

            If listeCodesRation.Contains(produit.Produit.Code_produit) Then
                ProduitCalculEnCour = listeProduitsCalcul.Where(Function(prod) prod.Code_produit = code_produit And prod.Code_groupe_produit = code_groupe_produit).Select(Function(prod) prod).FirstOrDefault
                If IsNothing(ProduitCalculEnCour) Then
                    ' Precondition: every code in listeCodesRation has an entry in
                    ' listeProduitsCalcul, because ProduitCalculSouhaite is dereferenced without a
                    ' check. The entry of another group is moved only if no result still asks for
                    ' that group. For example, product 10 saved in group 1 and now selected only
                    ' in group 2 keeps its saved data. If it is selected in both groups, the
                    ' group-2 line gets a new entry.
                    Dim ProduitCalculSouhaite As ProduitCalcul = listeProduitsCalcul.Where(Function(prod) prod.Code_produit = code_produit).Select(Function(prod) prod).FirstOrDefault
                    Dim ProduitCalculAEtePresent As Boolean = False
                    For Each produit1 As ProduitExtended In listeResultats
                        If produit1.Produit.Code_produit = code_produit And produit1.Code_groupe_produit = ProduitCalculSouhaite.Code_groupe_produit Then
                            ProduitCalculAEtePresent = True
                        End If
                    Next
                    If ProduitCalculAEtePresent = False Then
                        ProduitCalculEnCour = ProduitCalculSouhaite
                        ProduitCalculEnCour.Code_groupe_produit = code_groupe_produit
                    End If


                End If
            End If

            ' A new entry has no dry-matter quantity. It shares a ProduitCalculInfo with any entry
            ' of the same product, and the current step is added to that record's ListeEtapes.
            ' Otherwise a new record is created and registered for this step.
            If IsNothing(ProduitCalculEnCour) Then
                ProduitCalculEnCour = New ProduitCalcul()
                ProduitCalculEnCour.Code_calcul = Me.Code_calcul
                ProduitCalculEnCour.Code_produit = produit.Produit.Code_produit
                ProduitCalculEnCour.Code_etape_calcul = EtapeEnCours.Code_etape_calcul
                ProduitCalculEnCour.Code_user = CODE_TECHNICIEN_BASE
                ProduitCalculEnCour.Code_region_user = CODE_REGION_BASE


                ProduitCalculEnCour.Quantite_MS = Nothing
                ProduitCalculEnCour.ProduitX = ProduitViewModel.GetElementByCode(ProduitCalculEnCour.Code_produit, -1, -1)
                Dim ProduitAEteTrouvedansListe As Boolean = False
                For Each produit2 As ProduitCalculInfo In ListeProduitCalculInfo
                    If (produit2.Code_produit = produit.Produit.Code_produit) Then
                        ProduitAEteTrouvedansListe = True
                        ProduitCalculEnCour.ProduitCalculInfoX = produit2
                        ProduitCalculEnCour.ProduitCalculInfoX.ListeEtapes.Add(EtapeEnCours.Code_etape_calcul)
                        Exit For
                    End If
                Next
                If ProduitAEteTrouvedansListe = False Then
                    Dim ProduitCalculInfo As New ProduitCalculInfo(Me.Code_calcul, ProduitCalculEnCour.ProduitX, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, EtapeEnCours.Code_etape_calcul)
                    ListeProduitCalculInfo.Add(ProduitCalculInfo)
                    ProduitCalculEnCour.ProduitCalculInfoX = ProduitCalculInfo
                End If

            Else

                ' A reused entry has its displayed name refreshed: Nom_ration if it is not empty,
                ' otherwise Nom.
                If ProduitCalculEnCour.ProduitX.Nom_ration = "" Then
                    ProduitCalculEnCour.ProduitCalculInfoX.Nom_produit = ProduitCalculEnCour.ProduitX.Nom
                Else
                    ProduitCalculEnCour.ProduitCalculInfoX.Nom_produit = ProduitCalculEnCour.ProduitX.Nom_ration

                End If
            End If

            ' The group is always taken from the result, which also finishes the move of an entry
            ' reused from another group. i counts results from 0.
            ProduitCalculEnCour.Code_groupe_produit = produit.Code_groupe_produit
            ProduitCalculEnCour.Numero_ordre = i
            i += 1
            listeProduitsCalcul1.Add(ProduitCalculEnCour)
        Next
        ' Pruning runs after the new list is built, so info records of products dropped from this
        ' step lose the step.
        RafrachitListeProduitCalculInfo(listeResultats)

        Return listeProduitsCalcul1

    End Function
    ''' <summary>
    ''' For each info record used by the current step whose product is no longer in listeResultats,
    ''' the step is removed. The record is deleted once it has no steps left. For example, steps
    ''' {3,4} at step 4 become {3} and the record is kept, while {4} becomes empty and the record is
    ''' deleted. Deletions are collected first because removing from a list inside its For Each
    ''' throws.
    ''' </summary>
    Public Sub RafrachitListeProduitCalculInfo(listeResultats As List(Of ProduitExtended))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim ListeProduitInfoASupprimer As New List(Of ProduitCalculInfo)
        For Each produitcalculinfo In ListeProduitCalculInfo
            If IsNothing(produitcalculinfo.ListeEtapes) Then
                produitcalculinfo.ListeEtapes = New List(Of Integer)
            End If
            If produitcalculinfo.ListeEtapes.Contains(EtapeEnCours.Code_etape_calcul) Then
                Dim ProduitAEteTrouvedansListe As Boolean = False
                For Each produitResult As ProduitExtended In listeResultats
                    If produitcalculinfo.Code_produit = produitResult.Produit.Code_produit Then
                        ProduitAEteTrouvedansListe = True
                        Exit For
                    End If
                Next
                If ProduitAEteTrouvedansListe = False Then
                    produitcalculinfo.ListeEtapes.Remove(EtapeEnCours.Code_etape_calcul)
                    If produitcalculinfo.ListeEtapes.Count = 0 Then
                        ListeProduitInfoASupprimer.Add(produitcalculinfo)
                    End If
                End If
            End If

        Next
        For Each produitinfo As ProduitCalculInfo In ListeProduitInfoASupprimer
            ListeProduitCalculInfo.Remove(produitinfo)
        Next
    End Sub
    ''' <summary>
    ''' Builds a single entry and reuses an existing info record by product code. Unlike
    ''' AjouterProduitCalcul, it neither adds the current step to that record nor registers a new
    ''' record in ListeProduitCalculInfo.
    ''' </summary>
    Public Function CreerProduitCalcul(codeProduit As Integer, Optional niveau As Integer = 0) As ProduitCalcul
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim newProduitCalcul As New ProduitCalcul With {.Code_produit = codeProduit, .Code_calcul = Me.Code_calcul, .Code_etape_calcul = EtapeEnCours.Code_etape_calcul, .Code_user = CODE_TECHNICIEN_BASE,
            .Code_region_user = CODE_REGION_BASE, .Niveau = niveau}
        newProduitCalcul.ProduitX = ProduitViewModel.GetElementByCode(newProduitCalcul.Code_produit, -1, -1)

        For i As Integer = 0 To ListeProduitCalculInfo.Count - 1
            If ListeProduitCalculInfo(i).Code_produit = newProduitCalcul.Code_produit Then
                newProduitCalcul.ProduitCalculInfoX = ListeProduitCalculInfo(i)
                Exit For
            End If
        Next
        If IsNothing(newProduitCalcul.ProduitCalculInfoX) Then
            newProduitCalcul.ProduitCalculInfoX = New ProduitCalculInfo(Me.Code_calcul, newProduitCalcul.ProduitX, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, EtapeEnCours.Code_etape_calcul)
        End If
        Return newProduitCalcul
    End Function


    ''' <summary>
    ''' Uses late binding on an untyped list. SingleOrDefault throws if a nutrient code appears
    ''' twice. The exception is logged, and the remaining changes in this method are skipped.
    ''' </summary>
    Public Sub ChangerOrdreAffichageIdealSystem(ByVal source As IList)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            'A priori, il n'y aura que le PMS comme partie significative du PDIN et la MGN comme partie significative du PDIE dans le déficit ou l'excédant
            Dim pms = (From nutr In source.Cast(Of Object)() Where nutr.Code_nutriment = CodesNutriments.PMS Select nutr).SingleOrDefault
            Dim mgn = (From nutr In source.Cast(Of Object)() Where nutr.Code_nutriment = 73 Select nutr).SingleOrDefault
            ' In the single protein system, pms and mgn move to display order 4, PMS is hidden
            ' under MAT, and PDIN and PDIE are hidden. Otherwise pms and mgn take order 11, but
            ' visibility is not changed, so earlier hidden states remain.
            If CorrectionViewModel.CorrectionsCalcul.SystemeProteiqueUnique = True Then

                If IsNothing(pms) = False Then
                    pms.NutrimentX.Ordre_affichage = 4
                    If (CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.MAT) Then
                        pms.Etat.visible = Visibility.Collapsed
                    Else
                        pms.Etat.visible = Visibility.Visible
                    End If
                End If

                If IsNothing(mgn) = False Then
                    mgn.NutrimentX.Ordre_affichage = 4
                End If

                Dim pdin = (From nutr In source.Cast(Of Object)() Where nutr.Code_nutriment = Declarations.CodesNutriments.PDIN Select nutr).SingleOrDefault
                If IsNothing(pdin) = False Then
                    pdin.Etat.Visible = Visibility.Collapsed
                End If

                Dim PDIE = (From nutr In source.Cast(Of Object)() Where nutr.Code_nutriment = Declarations.CodesNutriments.PDIE Select nutr).SingleOrDefault
                If IsNothing(PDIE) = False Then
                    PDIE.Etat.Visible = Visibility.Collapsed
                End If
            Else
                If IsNothing(pms) = False Then
                    pms.NutrimentX.Ordre_affichage = 11
                End If
                If IsNothing(mgn) = False Then
                    mgn.NutrimentX.Ordre_affichage = 11
                End If
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Numero is compared exactly as a Single. The result is Nothing if no step matches, and the
    ''' call throws if more than one step matches.
    ''' </summary>
    Public Function GetEtapeByNumero(numero As Single) As EtapeCalcul
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim retour = (From etape In Me.ListeEtapesCalcul Where etape.Numero = numero Select etape).SingleOrDefault
        Return retour
    End Function

    Public Function GetEtapeReference() As EtapeCalcul
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' 4.5 is exactly representable as a Single, so the equality test on Numero can match.
        Dim retour = (From etape In Me.ListeEtapesCalcul Where etape.Numero = 4.5 Select etape).SingleOrDefault
        Return retour
    End Function

    Public Sub RafrachitGMQBande(sender As Object, e As RoutedEventArgs) Handles CriteresViewModel.GMQRefChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Val reads the leading numeric part of the text, and CInt rounds halves to even. For
        ' example, "850 g" gives 850, "850.5" gives 850, and text with no number gives 0.
        GMQ_bande = CInt(Val(CriteresViewModel.GMQRef))
    End Sub

    ''' <summary>
    ''' When loading, saved actions are read first, and then the actions available for the
    ''' production are loaded. The method returns the available list.
    ''' </summary>
    Public Function ChargerListeActionsCalcul() As List(Of ActionCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If ChargementCalcul = True Then
            Me.ActionCalculViewModel.ChargerActionsSauvegardees(Code_calcul)
        End If
        Me.ActionCalculViewModel.ChargerListeActionsCalcul(Code_production)
        Return Me.ActionCalculViewModel.ListeActionsDisponibles
    End Function

    Public Sub ActionCalculChange(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ActionCalculViewModel.Etape2Change
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Events raised during loading do not mark step 2 as changed; only later edits do.
        If (Me.ChargementCalcul = False) Then
            Me.Etape2Change = True
        End If

    End Sub


    ''' <summary>
    ''' Only suppresses finalization; this method releases no resources itself.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
