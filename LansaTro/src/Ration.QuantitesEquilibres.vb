Imports System.Windows.Input
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Threading
Imports System.Runtime.CompilerServices

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable


#Region "Déclaration des variables"
#End Region

#Region "Déclaration des fonctions et procédures"
    ''' <summary>
    ''' Builds step 8 from the current step's lists, solves one or two products that have no
    ''' dry-matter quantity, then offers the intake adjustment. The current step is captured before
    ''' SetEtapeSuivant moves it. Every path ends with one SetEtapePrecedent call, pairing with that
    ''' SetEtapeSuivant.
    ''' </summary>
    Public Sub CalculeQuantitesEquilibres()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Calcul les quantités de produits pour arriver à l'équilibre
        'A l'issue du calcul la dernière étape est sélectionnée

        Dim EtapePrecedente As EtapeCalcul
        Dim NbProduitSansQuantite As Integer
        Dim RapportProportionnalite As Single
        Dim NbIteration As Integer
        Dim ProduitEtape8 As ProduitCalcul
        Dim ProduitEtapeCumulee As ProduitCalcul
        Dim ProduitCumule As ProduitCalcul

        'Sauvegarde de l'étape précédente
        EtapePrecedente = EtapeEnCours
        'Positionne l'étape en cours sur l'étape 8
        SetEtapeSuivant()

        'Initialisation de la liste des produits de l'étape 8
        EtapeEnCours.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        'Création des produits dans la liste des produits
        For Each ProduitCumuleEtape7 As ProduitCalcul In EtapePrecedente.Donnees.ListeProduitCalcul
            ' A new instance is made per product so the step-8 list holds its own objects, each
            ' tagged 8 below.
            ProduitEtape8 = New ProduitCalcul
            ProduitEtape8.CopyFrom(ProduitCumuleEtape7)
            'Affecte l'étape correspondante au produit
            ProduitEtape8.Code_etape_calcul = 8

            'Ajout du produit dans la liste des produits
            EtapeEnCours.Donnees.ListeProduitCalcul.Add(ProduitEtape8)
        Next

        'Création de la liste des produits cumulés
        EtapeEnCours.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

        'Copie des produits cumulés de l'étape précédente dans l'étape 8
        For Each ProduitEtapePrecedente As ProduitCalcul In EtapePrecedente.Donnees.ListeProduitCumulee
            ProduitCumule = New ProduitCalcul
            ProduitCumule.CopyFrom(ProduitEtapePrecedente)
            'Copie l'étape 7 dans l'étape 8
            If ProduitCumule.Code_etape_calcul = 7 Then
                ' Step-7 entries are added only as copies tagged 8. Entries from other steps are
                ' added as copies that keep their own step code.
                ProduitEtapeCumulee = New ProduitCalcul
                ProduitEtapeCumulee.CopyFrom(ProduitCumule)
                ProduitEtapeCumulee.Code_etape_calcul = 8
                EtapeEnCours.Donnees.ListeProduitCumulee.Add(ProduitEtapeCumulee)
            Else
                EtapeEnCours.Donnees.ListeProduitCumulee.Add(ProduitCumule)
            End If
        Next
        'Lance le recalcul de la liste des rations
        RecalculeTout()

        'Compte du nombre de produits sans quantité
        NbProduitSansQuantite = 0
        ' Only cumulated entries tagged with step 8 and with no dry-matter quantity are counted.
        ' Zero means nothing to solve, and one and two go to the matching branch. Three or more
        ' solve nothing but still reach the intake adjustment and the step restore.
        For Each ProduitCumuleEtape8 As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCumulee
            If ProduitCumuleEtape8.Code_etape_calcul = 8 Then
                If IsNothing(ProduitCumuleEtape8.Quantite_MS) = True Then
                    NbProduitSansQuantite = NbProduitSansQuantite + 1
                End If
            End If
        Next

        'Test du nombre de produits sans quantité-----------------------------------------
        'Si tous les produits ont une quantité
        If NbProduitSansQuantite = 0 Then
            'Repositionne l'étape en cours sur l'étape précédente
            SetEtapePrecedent()
            'Sort de la procédure de calcul
            'Si un produit n'a pas de quantité
        Else
            ' The lookups in this branch use SingleOrDefault, so a product code found more than
            ' once in the cumulated list throws. Each code is expected there only once.
            If NbProduitSansQuantite = 1 Then
                'Recherche le produit dans les produits cumulés
                Dim ProduitAssocie As ProduitCalcul

                'Récupère le produit pour lequel il faut déterminer une quantité
                Dim ProduitPrincipal As ProduitCalcul = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee _
                                                         Where prod.Code_etape_calcul = 8 _
                                                         AndAlso IsNothing(prod.Quantite_MS) _
                                                         Select prod).SingleOrDefault

                'Lancement de la détermination de la quantitédu produit selon les besoins de l'animal
                'Récupération des apports et besoins de l'animal
                Dim BesoinUFL As Single = 0
                Dim BesoinPDIE As Single = 0
                Dim ApportUFL As Single = 0
                Dim ApportPDIE As Single = 0
                Dim CoeffEnergie As Single = 0
                Dim CoeffProteine As Single = 0
                ' ProduitPrincipal must be exactly one step-8 entry without a quantity. Two such
                ' entries throw; none gives Nothing, and the product-code lookup that follows
                ' cannot run on it.
                RenvoieApportBesoinPourCalculEquilibre(BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine, ProduitPrincipal, 0, 0, Nothing, Nothing)

                'Recherche du produit associé pour récupérer la quantité qui lui a été affecté
                'Récupération des besoins de l'animal
                ProduitAssocie = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee _
                                  Where prod.Code_produit = ProduitPrincipal.Code_produit _
                                  Select prod).SingleOrDefault

                'Vérifie que les Apports ne sont pas obsoletes pour calcul
                'Si Apports = Besoins
                If ApportUFL >= BesoinUFL And ApportPDIE >= BesoinPDIE Then
                    ' Messages are suppressed while saving or loading; the quantity below is still
                    ' set.
                    If SauvegardeEnCours = False And ChargementCalcul = False Then
                        MsgBox(TraitementChaines.Traduire("Les besoins énergétiques et protéiques sont déjà couverts"))
                    End If
                    ' When needs are already covered, the quantity is set to zero rather than left
                    ' empty, whether or not the message is shown.
                    ProduitAssocie.Quantite_MS = 0
                Else
                    Dim QMS As Single
                    'Si Apports < Besoins
                    'Si ratio apport sur besoin UFL = Ratio apport sur besoin PDIE = <1 (c'est forcément le cas)
                    'Si MAT >= 10 alors augmente proportionnellement les quantités de produits
                    'Si MAT < 10 alors ajout du produit de CBurées de mais
                    'Renvoie la quantité de MS en CB à utiliser
                    If CouvrirAvecUnProduit(QMS, BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine) = True Then
                        ProduitAssocie.Quantite_MS = QMS
                        'Calcul l'interpolation des apports
                        Call RecalculApportsBesoins()

                        'Si écart UFL ou PDIE > 5% ET NbIteration < 3 alors
                        NbIteration = 1
                        ' QMS from the first solve is a total. Inside the loop, the QMS returned
                        ' by CouvrirAvecUnProduit is added to the current quantity as an
                        ' increment.
                        RenvoieApportBesoinPourCalculEquilibre(BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine, ProduitPrincipal, 0, 0, Nothing, Nothing)
                        ' The tolerance is an absolute gap of 0.05 in UFL or PDIE, not a
                        ' percentage. NbIteration starts at 1 and the loop stops at 3, so there
                        ' are at most two correction passes after the first solve.
                        Do While (System.Math.Abs(BesoinUFL - ApportUFL) > 0.05 Or System.Math.Abs(BesoinPDIE - ApportPDIE) > 0.05) And NbIteration < 3

                            'Si ratio = <1
                            If ApportUFL < BesoinUFL Or ApportPDIE < BesoinPDIE Then
                                'Augmente la quantite de MS en CB à utiliser : QMS = QMS + QMS ajoutée par l'appel de CouvrirAvecUnProduit
                                'Renvoie la quantite de MS en CB à ajouter à la quantite déjà présente 
                                CouvrirAvecUnProduit(QMS, BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine)
                                'Incrémente la quantite de MS du produit affecté
                                QMS = ProduitAssocie.Quantite_MS + QMS
                            Else
                                'Applique le plus petit ratio à toutes les quantités

                                'Détermine quel est le plus petit ratio 
                                RapportProportionnalite = BesoinUFL / ApportUFL
                                ' Keeps the larger of the two need/supply ratios. Both are at most
                                ' 1 here because supply already covers both needs; for example,
                                ' 0.90 for UFL and 0.96 for PDIE gives 0.96.
                                If BesoinPDIE / ApportPDIE > RapportProportionnalite Then
                                    RapportProportionnalite = BesoinPDIE / ApportPDIE
                                End If
                                'Applique le plus petit ratio aux quantités de tous les produits
                                QMS = ProduitAssocie.Quantite_MS * RapportProportionnalite
                            End If

                            'Applique la quantité au produit associé
                            ProduitAssocie.Quantite_MS = QMS

                            'Calcul l'interpolation des apports
                            Call RecalculApportsBesoins()

                            RenvoieApportBesoinPourCalculEquilibre(BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine, ProduitPrincipal, 0, 0, Nothing, Nothing)
                            NbIteration = NbIteration + 1
                        Loop

                    Else
                        'Si produit avec UFL > UFL animal ET PDIE > PDIE animal appliquer condition 2)
                        'Sinon message : Produit(s) inadapté(s) : impossible de couvrir les besoins de l'animal avec ce/ces produit(s)
                        If SauvegardeEnCours = False And ChargementCalcul = False Then
                            ' On failure the associated quantity is left as it was and is still
                            ' copied onto the step-8 entry afterwards.
                            MsgBox(TraitementChaines.Traduire("Impossible de couvrir avec ces produits !"))
                        End If
                    End If
                End If

                'Alimente le produit associé avec la quantité calculée
                ProduitPrincipal.Quantite_MS = ProduitAssocie.Quantite_MS
                '2 produits non renseignés---------------------------------------------
            ElseIf NbProduitSansQuantite = 2 Then
                'Recherche des 2 produits non valorisés dans les produits cumulés
                Dim PremierProduitAssocie As ProduitCalcul
                Dim DeuxiemeProduitAssocie As ProduitCalcul
                Dim QuantiteMS1 As Single = 0
                Dim QuantiteMS2 As Single = 0

                ' The two products solved are the step-8 cumulated entries that have no
                ' dry-matter quantity, the same ones that were counted above.
                Dim ProduitsPrincipaux() As ProduitCalcul = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee _
                                                             Where prod.Code_etape_calcul = 8 _
                                                             AndAlso IsNothing(prod.Quantite_MS) _
                                                             Select prod).ToArray

                'Récupération des apports et besoins de l'animal
                Dim BesoinUFL As Single
                Dim BesoinPDIE As Single
                Dim ApportUFL As Single
                Dim ApportPDIE As Single
                Dim CoeffEnergie As Single
                Dim CoeffProteine As Single
                Dim CoeffEnergie2 As Single
                Dim CoeffProteine2 As Single

                ' The second pair of coefficients and the second product feed the two-product
                ' solve.
                RenvoieApportBesoinPourCalculEquilibre(BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine, ProduitsPrincipaux(0), CoeffEnergie2, CoeffProteine2, ProduitsPrincipaux(1), Nothing)

                'Récupération des produits associés
                '1er Produit associé
                PremierProduitAssocie = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee _
                        Where prod.Code_produit = ProduitsPrincipaux(0).Code_produit _
                        Select prod).SingleOrDefault

                '2è Produit associé
                DeuxiemeProduitAssocie = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee _
                            Where prod.Code_produit = ProduitsPrincipaux(1).Code_produit _
                            Select prod).SingleOrDefault

                'Si Apports = Besoins
                If ApportUFL >= BesoinUFL And ApportPDIE >= BesoinPDIE Then
                    If SauvegardeEnCours = False And ChargementCalcul = False Then
                        MsgBox(TraitementChaines.Traduire("Les besoins énergétiques et protéiques sont déjà couverts"))
                    End If
                    PremierProduitAssocie.Quantite_MS = 0
                    DeuxiemeProduitAssocie.Quantite_MS = 0
                Else
                    'Si Apports < Besoins
                    If CouvrirAvecDeuxProduits(QuantiteMS1, QuantiteMS2, BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, _
                    CoeffEnergie2, CoeffProteine, CoeffProteine2) = True Then
                        PremierProduitAssocie.Quantite_MS = QuantiteMS1
                        DeuxiemeProduitAssocie.Quantite_MS = QuantiteMS2

                        'Calcul l'interpolation des apports
                        Call RecalculApportsBesoins()

                        NbIteration = 1
                        RenvoieApportBesoinPourCalculEquilibre(BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine, ProduitsPrincipaux(0), CoeffEnergie2, CoeffProteine2, ProduitsPrincipaux(1), Nothing)
                        ' Same absolute tolerance and two-pass limit as the one-product loop.
                        Do While (System.Math.Abs(BesoinUFL - ApportUFL) > 0.05 Or System.Math.Abs(BesoinPDIE - ApportPDIE) > 0.05) And NbIteration < 3
                            'Si ratio = < 1
                            If ApportUFL < BesoinUFL Or ApportPDIE < BesoinPDIE Then
                                'Renvoie les quantités de MS à ajouter
                                CouvrirAvecDeuxProduits(QuantiteMS1, QuantiteMS2, BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, _
                                CoeffEnergie2, CoeffProteine, CoeffProteine2)
                                'Incrémente la quantite de MS du produit affecté
                                QuantiteMS1 = PremierProduitAssocie.Quantite_MS + QuantiteMS1
                                ' Both results from CouvrirAvecDeuxProduits are increments added
                                ' to the current quantities.
                                QuantiteMS2 = DeuxiemeProduitAssocie.Quantite_MS + QuantiteMS2
                            Else
                                'Applique le plus petit ratio à toutes les quantités
                                'Détermine quel est le plus petit ratio 
                                RapportProportionnalite = BesoinUFL / ApportUFL
                                If BesoinPDIE / ApportPDIE > RapportProportionnalite Then
                                    RapportProportionnalite = BesoinPDIE / ApportPDIE

                                End If
                                'Applique le plus petit ratio aux quantités de tous les produits
                                QuantiteMS1 = PremierProduitAssocie.Quantite_MS * RapportProportionnalite
                                QuantiteMS2 = DeuxiemeProduitAssocie.Quantite_MS * RapportProportionnalite
                            End If

                            'Applique la quantité au produit associé
                            PremierProduitAssocie.Quantite_MS = QuantiteMS1
                            DeuxiemeProduitAssocie.Quantite_MS = QuantiteMS2
                            'Calcul l'interpolation des apports
                            Call RecalculApportsBesoins()

                            RenvoieApportBesoinPourCalculEquilibre(BesoinUFL, BesoinPDIE, ApportUFL, ApportPDIE, CoeffEnergie, CoeffProteine, ProduitsPrincipaux(0), CoeffEnergie2, CoeffProteine2, ProduitsPrincipaux(1), Nothing)
                            NbIteration = NbIteration + 1
                        Loop
                    Else
                        'On prévient qu'avec ces produits,on ne peut pas couvrir l'animal
                        If SauvegardeEnCours = False And ChargementCalcul = False Then
                            MsgBox(TraitementChaines.Traduire("Impossible de couvrir avec ces produits !"))
                        End If
                    End If
                End If

                'Alimente les produits associés avec la quantité calculée
                ProduitsPrincipaux(0).Quantite_MS = PremierProduitAssocie.Quantite_MS
                ProduitsPrincipaux(1).Quantite_MS = DeuxiemeProduitAssocie.Quantite_MS
            End If

            'AJUSTEMENT A LA CAPACITE D'INGESTION
            If SauvegardeEnCours = False Then
                ' No adjustment runs during a save. During loading the method is still called, but
                ' it shows no prompt and changes nothing.
                AjusterMSTIEtape5()
            End If
            'Repositionne l'étape en cours sur l'étape précédente
            Call SetEtapePrecedent()
        End If 'Fin Test du nombre de produits sans quantité

    End Sub

    ''' <summary>
    ''' Scales every dry-matter quantity in the steps numbered 4, 4.5, 5 and 5.5 so that total
    ''' supplied dry matter (MSTI) meets intake capacity, and only after the user agrees. All four
    ''' steps must exist: a missing one comes back as Nothing, and the loop over it throws.
    ''' </summary>
    Public Sub AjusterMSTIEtape5()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim Etape5, Etape4_5, Etape6, Etape6_5 As EtapeCalcul
        Dim RapportProportionnalite As Single
        Dim IterationMS As Integer

        Etape5 = (From etape As EtapeCalcul In ListeEtapesCalcul _
                     Where etape.Numero = 4 _
                       Select etape).SingleOrDefault
        Etape4_5 = (From etape As EtapeCalcul In ListeEtapesCalcul _
                               Where etape.Numero = 4.5 _
                                 Select etape).SingleOrDefault
        Etape6 = (From etape As EtapeCalcul In ListeEtapesCalcul _
                            Where etape.Numero = 5 _
                              Select etape).SingleOrDefault
        Etape6_5 = (From etape As EtapeCalcul In ListeEtapesCalcul _
                          Where etape.Numero = 5.5 _
                            Select etape).SingleOrDefault

        ' Runs only when supply exceeds capacity, so the ratio starts below 1. For example, a
        ' capacity of 18 and a supply of 20 give 0.9, and every quantity shrinks by 10% on the
        ' first pass.
        If Me.EtapeEnCours.Donnees.Apports.MSTI > Me.EtapeEnCours.Donnees.Besoins.MSTI And ChargementCalcul = False Then
            Mouse.OverrideCursor = Cursors.Wait
            If MsgBox(TraitementChaines.Traduire("Voulez-vous ajuster les apports totaux de MSTI") & Chr(13) & TraitementChaines.Traduire("en fonction de la capacité d'ingestion ?"), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then

                IterationMS = 1
                RapportProportionnalite = Me.EtapeEnCours.Donnees.Besoins.MSTI / Me.EtapeEnCours.Donnees.Apports.MSTI

                ' Stops within 1% of capacity (0.99 to 1.01) or after four scaling passes, with
                ' IterationMS going from 1 to 4.
                Do While (RapportProportionnalite > 1.01 Or RapportProportionnalite < 0.99) And IterationMS < 5
                    'Augmente les quantités pour atteindre l'équilibre MS
                    For Each etape As EtapeCalcul In {Etape5, Etape4_5, Etape6, Etape6_5}
                        For Each ProductionCumule As ProduitCalcul In etape.Donnees.ListeProduitCumulee
                            ' Empty quantities stay empty; only set ones are scaled.
                            If Not IsNothing(ProductionCumule.Quantite_MS) Then
                                ProductionCumule.Quantite_MS = ProductionCumule.Quantite_MS * RapportProportionnalite
                            End If
                        Next
                    Next
                    Call RecalculApportsBesoins()
                    RapportProportionnalite = Me.EtapeEnCours.Donnees.Besoins.MSTI / Me.EtapeEnCours.Donnees.Apports.MSTI
                    IterationMS = IterationMS + 1

                Loop

                'Affecte les quantités finales à l'étape 5
                For Each ProduitCumule As ProduitCalcul In Me.EtapeEnCours.Donnees.ListeProduitCumulee
                    ' Copies the scaled quantities of step-7 entries into the product list of the
                    ' step numbered 5, matched by product code. Codes absent there are skipped.
                    If ProduitCumule.Code_etape_calcul = 7 Then
                        Dim NomProduit As String = ProduitCumule.Code_produit
                        Dim ProduitCalcul As ProduitCalcul = (From prod In Etape6.Donnees.ListeProduitCalcul
                                                              Where prod.Code_produit = NomProduit _
                                                                Select prod).SingleOrDefault

                        If Not IsNothing(ProduitCalcul) Then
                            ProduitCalcul.Quantite_MS = ProduitCumule.Quantite_MS
                        End If
                    End If
                Next

            End If

            ' Resets the cursor whether the user answers Yes or No.
            Mouse.OverrideCursor = Cursors.Arrow
        End If
    End Sub

#End Region

End Class
