' Builds and balances a five-row feeding plan for one ration: start, middle and finish rows taken
' from the fattening periods, plus a midpoint row between each pair. Each row holds its own clone
' of the current ration, whose etape85 step takes the Donnees of one CI level. The reference
' product list, whose dry-matter totals drive every row's MSTI and MSFI needs, is shared by all
' rows. InitialiserRationnement must run before the other balancing and refresh methods, since it
' is the only method here that assigns each row's RationLigne. Those methods end by rebuilding
' ListeBilan through ConvertirRationToTable, and product values are matched by position between
' the grid rows, each row's cumulated product list and the reference-then-current product lists,
' so all three must keep the same order.
Imports System.Windows.Input

''' <summary>
''' ListeLignes indices are fixed by the constructor: 0 start, 1 first midpoint, 2 the period-2 row,
''' 3 second midpoint, 4 finish. CalculerRationnement and VerifierCoherence address rows by these
''' indices.
''' </summary>
Public Class TableauRationnement

    ' The feeding step: ChargerListeNiveauxCI fills the levels' cumulated products from step code 6 (etape45).
    Private Enum EtapeEnCours
        NOURRISAGE = CodesEtapesCalcul.etape45
    End Enum

    ''' <summary>
    ''' Setting the ration also captures its PoidsVif criterion, read as Integer, into
    ''' _poidsReferenceRation, which VerifierCoherence later compares against.
    ''' </summary>
    Private _rationEnCours As Ration
    Public Property RationEnCours As Ration
        Get
            Return _rationEnCours
        End Get
        Set(value As Ration)
            _rationEnCours = value
            ' SingleOrDefault returns Nothing when the criterion is absent, leaving the previous
            ' reference weight in place, and throws when two criteria share the PoidsVif code.
            Dim pasPoidsRef = (From source In _rationEnCours.CriteresViewModel.ListeCalculCritere Where source.Code_critere = CodesCriteres.PoidsVif Select source).SingleOrDefault

            If Not IsNothing(pasPoidsRef) Then
                ' A fractional Valeur is rounded to the nearest integer by the conversion, halves
                ' going to the even neighbour, so 612.5 is stored as 612.
                _poidsReferenceRation = CType((From source In _rationEnCours.CriteresViewModel.ListeCalculCritere Where source.Code_critere = CodesCriteres.PoidsVif Select source).SingleOrDefault.Valeur, Integer)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Weight that marks the reference row: any row whose Poids equals it is treated as the
    ''' reference in InitialiserRationnement, ConvertirRationToTable, RafraichitListeProduits and
    ''' EffacerValeurs. It is copied from Poids_reference in the constructor.
    ''' </summary>
    Private _poidsReference As Integer
    Public Property PoidsReference As Integer
        Get
            Return _poidsReference
        End Get
        Set(value As Integer)
            _poidsReference = value
        End Set
    End Property

    ''' <summary>
    ''' PoidsVif of the ration at the time RationEnCours was last set; in this class only
    ''' VerifierCoherence reads it.
    ''' </summary>
    Private _poidsReferenceRation As Integer
    Public Property PoidsReferenceRation As Integer
        Get
            Return _poidsReferenceRation
        End Get
        Set(value As Integer)
            _poidsReferenceRation = value
        End Set
    End Property

    Private _pas As Integer
    Public Property Pas As Integer
        Get
            Return _pas
        End Get
        Set(value As Integer)
            _pas = value
        End Set
    End Property

    ''' <summary>
    ''' Mix size in MB; ConvertirRationToTable scales the reference row's MB quantities so their
    ''' rounded sum comes out at this value.
    ''' </summary>
    Private _melange As Integer
    Public Property Melange As Integer
        Get
            Return _melange
        End Get
        Set(value As Integer)
            _melange = value
        End Set
    End Property

    ''' <summary>
    ''' Cumulated products of the feeding step, the basis for MSFI, MsMineraux and MSTI. Every row's
    ''' ListeProduitCumulee is read as if it started with these products in this order.
    ''' </summary>
    Private _listeProduitsReference As List(Of ProduitCalcul)
    Public Property ListeProduitsReference As List(Of ProduitCalcul)
        Get
            Return _listeProduitsReference
        End Get
        Set(value As List(Of ProduitCalcul))
            ' Assigning a new list recomputes the dry-matter totals at once. Changing the list in
            ' place afterwards, as the RemoveAll in InitialiserRationnement does, leaves the
            ' totals as they were computed at assignment.
            _listeProduitsReference = value
            InitialiserDonneesRation()
        End Set
    End Property

    ''' <summary>
    ''' Products of the current selection that are not among the reference products; in the grid and
    ''' in each row's cumulated list they follow the reference products.
    ''' </summary>
    Private _listeProduitsEnCours As New List(Of ProduitCalcul)
    Public Property ListeProduitsEnCours As List(Of ProduitCalcul)
        Get
            Return _listeProduitsEnCours
        End Get
        Set(value As List(Of ProduitCalcul))
            _listeProduitsEnCours = value
        End Set
    End Property

    ''' <summary>
    ''' Grid rows, rebuilt from scratch by ConvertirRationToTable: four header rows, one row per
    ''' product, then Total MS and Total MB.
    ''' </summary>
    Private _listeBilan As BilanRationnementCollection
    Public Property ListeBilan As BilanRationnementCollection
        Get
            Return _listeBilan
        End Get
        Set(value As BilanRationnementCollection)
            _listeBilan = value
        End Set
    End Property

    ''' <summary>
    ''' The five rows built by the constructor. In this class their RationLigne is assigned only by
    ''' InitialiserRationnement.
    ''' </summary>
    Private _listeLignes As List(Of LigneRationnement)
    Public Property ListeLignes As List(Of LigneRationnement)
        Get
            Return _listeLignes
        End Get
        Set(value As List(Of LigneRationnement))
            _listeLignes = value
        End Set
    End Property

    ''' <summary>
    ''' Sum of Quantite_MS over reference products flagged EstUnTypeMSFI. RemplirQuantites and
    ''' EffacerValeurs divide by it when splitting a row's MSFIkgMS between those products.
    ''' </summary>
    Private _msfi As Single
    Public ReadOnly Property MSFI() As Single
        Get
            Return _msfi
        End Get
    End Property

    Private _msMineraux As Single
    Public ReadOnly Property MsMineraux() As Single
        Get
            Return _msMineraux
        End Get
    End Property

    ''' <summary>
    ''' MsMineraux as a percentage of MSTI; InitialiserLigneRation subtracts that share of each
    ''' row's MSTI when deriving MSConcentre.
    ''' </summary>
    Private _msMinerauxPourcent As Single
    Public ReadOnly Property MsMinerauxPourcent() As Single
        Get
            Return _msMinerauxPourcent
        End Get
    End Property

    ''' <summary>
    ''' Total Quantite_MS of every reference product, the denominator of both percentages.
    ''' </summary>
    Private _msti As Single
    Public ReadOnly Property MSTI() As Single
        Get
            Return _msti
        End Get
    End Property

    ''' <summary>
    ''' MSFI as a percentage of MSTI; InitialiserLigneRation adds a weight correction to it to get
    ''' each row's MSFIplan.
    ''' </summary>
    Private _msfiPourcent As Single
    Public ReadOnly Property MSFIPourcent() As Single
        Get
            Return _msfiPourcent
        End Get
    End Property

    ''' <summary>
    ''' Recomputes the five totals from ListeProduitsReference, zeroing them first so repeated calls
    ''' do not accumulate. Example: 6 kg MSFI, 3 kg concentrate and 1 kg mineral MS give MSTI 10,
    ''' MSFI 6, MsMineraux 1, MSFIPourcent 60 and MsMinerauxPourcent 10. With an empty list the
    ''' Single divisions give NaN rather than an exception.
    ''' </summary>
    Private Sub InitialiserDonneesRation()
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me._msfi = 0
        Me._msfiPourcent = 0
        Me._msMineraux = 0
        Me._msMinerauxPourcent = 0
        Me._msti = 0

        For Each produit As ProduitCalcul In _listeProduitsReference
            Me._msti += Val(produit.Quantite_MS)

            ' Products loaded without their ProduitX are resolved by code here, because the type
            ' tests below and in the other methods read it.
            If IsNothing(produit.ProduitX) Then
                produit.ProduitX = ProduitViewModel.GetElementByCode(produit.Code_produit, -1, -1)
            End If

            ' The mineral and MSFI tests are independent, so a product flagged as both is counted
            ' in both totals.
            If produit.ProduitX.EstUnTypeMineral Then
                Me._msMineraux += Val(produit.Quantite_MS)
            End If

            If produit.ProduitX.EstUnTypeMSFI Then
                Me._msfi += Val(produit.Quantite_MS)
            End If
        Next

        Me._msfiPourcent = _msfi / _msti * 100
        Me._msMinerauxPourcent = _msMineraux / _msti * 100
    End Sub

    ''' <summary>
    ''' Derives a row's needs from its weight and GMQ. Each result feeds the next: MSFI correction,
    ''' MSTI per 100 kg, GMQ effect, MSTI (per-100-kg value times Poids/100 plus a race
    ''' coefficient), planned MSFI share, MSFI kg, and concentrate MS as what remains after MSFI and
    ''' minerals. It reads MSFIPourcent and MsMinerauxPourcent, so ListeProduitsReference must be
    ''' set first. Example, 600 kg, GMQ 1300, MSFIPourcent 40, 2% minerals, coefficient 0: 1.85-0.05
    ''' = 1.80 per 100 kg, MSTI 10.8, MSFIplan 38, MSFIkgMS 4.10, MSConcentre 10.8-4.10-0.22 = 6.48.
    ''' </summary>
    Private Sub InitialiserLigneRation(ByVal ligne As LigneRationnement, ByVal gmq As Single)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'Calcul du correctif MSFI/PV
        If ligne.Poids <= 550 Then
            ligne.CorrectifMSFI = 0
        Else
            ' Above 550 kg the MSFI share drops 0.04 point per kg, starting from zero at 550: 600
            ' kg gives -0.04*600+22 = -2.
            ligne.CorrectifMSFI = -0.04 * ligne.Poids + 22
        End If

        'Calcul du besoin MSTI 100kg
        If ligne.Poids < 300 Then
            ligne.MSTI100kg = 2.3
        ElseIf ligne.Poids > 800 Then
            ligne.MSTI100kg = 1.6
        Else
            ' Between 300 and 800 kg the value follows a quadratic in weight: 600 kg gives about
            ' 0.4254 - 1.5255 + 2.9506 = 1.85. The curve gives about 2.29 at 300 and 1.67 at 800,
            ' so the fixed values on either side differ slightly from its ends.
            ligne.MSTI100kg = 1.1816 * 0.000001 * (ligne.Poids ^ 2) - 0.0025424892 * ligne.Poids + 2.9506129497
        End If

        'Calcul de l'effet du GMQ
        If ligne.Poids < 550 And ligne.GMQ < 1700 Then
            ' Below 550 kg each g of GMQ under 1700 costs 0.00025 kg per 100 kg: 1500 gives -0.05.
            ' The effect is never positive.
            ligne.EffetGMQ = (ligne.GMQ - 1700) * 0.00025
        ElseIf ligne.Poids > 551 And ligne.GMQ < 1500 Then
            ' Above 551 kg the threshold drops to 1500, so 1300 gives -0.05. Weights of exactly
            ' 550 or 551, and GMQs at or over the threshold, get 0.
            ligne.EffetGMQ = (ligne.GMQ - 1500) * 0.00025
        Else
            ligne.EffetGMQ = 0
        End If

        'Calcul du besoin MSTI100kg definitif
        ligne.MSTI100kgDef = ligne.MSTI100kg + ligne.EffetGMQ

        'Calcul du besoin MSTI
        ligne.MSTI = ligne.MSTI100kgDef * (ligne.Poids / 100) + CalculeBesoinsJBBR.RenvoieCoeffMSTI(ligne.RationLigne.Code_race)

        'Calcul du besoin MFSI%
        ligne.MSFIplan = Me.MSFIPourcent + ligne.CorrectifMSFI

        'Calcul du besoin MSFI Kg/j
        ligne.MSFIkgMS = (ligne.MSFIplan * ligne.MSTI) / 100

        'Calcul du besoin MS concentré
        ligne.MSConcentre = ligne.MSTI - ligne.MSFIkgMS - (ligne.MSTI * Me.MsMinerauxPourcent) / 100
    End Sub

    ''' <summary>
    ''' Sets a row's MSFI and mineral quantities from the reference products, matched by index, so
    ''' the row's ListeProduitCumulee must hold the reference products first and in the same order.
    ''' Each MSFI product gets the row's MSFIkgMS split by its share of the reference MSFI:
    ''' reference MSFI products of 3 and 1 kg with MSFIkgMS 6 give 4.5 and 1.5. Minerals keep their
    ''' reference quantity. Other products are left for CalculePlus2Inconnues and
    ''' CalculeComplementation.
    ''' </summary>
    Public Sub RemplirQuantites(ByVal ligne As LigneRationnement)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        For i As Integer = 0 To ListeProduitsReference.Count - 1
            If Me.ListeProduitsReference(i).ProduitX.EstUnTypeMSFI Then
                ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).Quantite_MS = ligne.MSFIkgMS * (ListeProduitsReference(i).Quantite_MS / Me.MSFI)
            End If

            If Me.ListeProduitsReference(i).ProduitX.EstUnTypeMineral Then
                ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).Quantite_MS = Me.ListeProduitsReference(i).Quantite_MS
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the five rows from the fattening periods and splits the products in two. The
    ''' reference list comes from the feeding step's cumulated products. ListeProduitsEnCours comes
    ''' from the third CI level of step etape85, minus the reference products. Setting RationEnCours
    ''' first captures the reference PoidsVif. Assigning ListeProduitsReference computes the totals
    ''' that InitialiserLigneRation needs later.
    ''' </summary>
    Public Sub New(ByVal ration As Ration)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.RationEnCours = ration

        Me.PoidsReference = RationEnCours.Poids_reference
        Me.Melange = RationEnCours.Quantite_melange

        ' Both steps are looked up by code; SingleOrDefault throws if a code appears in more than
        ' one step.
        Dim referenceEtape As EtapeCalcul = (From source In ration.ListeEtapesCalcul Where source.Code_etape_calcul = EtapeEnCours.NOURRISAGE Select source).SingleOrDefault
        Dim selectionEtape As EtapeCalcul = (From source In ration.ListeEtapesCalcul Where source.Code_etape_calcul = Declarations.CodesEtapesCalcul.etape85 Select source).SingleOrDefault

        Me.ListeLignes = New List(Of LigneRationnement)

        ' Periods are matched by Code_periode_engraissement, not by position. An absent code
        ' leaves its weight and GMQ at 0, and codes other than 1 to 3 are ignored.
        Dim poidsD As Integer = 0
        Dim poidsR As Integer = 0
        Dim poidsG As Integer = 0
        Dim GmqD As Integer = 0
        Dim GmqR As Integer = 0
        Dim GmqG As Integer = 0

        For Each item As PeriodeEngraissement In ration.PeriodeEngraissementViewModel.ListePeriodesEngraissement
            Select Case item.Code_periode_engraissement
                Case 1
                    poidsD = item.PV
                    GmqD = item.GMQ
                Case 2
                    poidsR = item.PV
                    GmqR = item.GMQ
                Case 3
                    poidsG = item.PV
                    GmqG = item.GMQ
            End Select
        Next

        '' Nourrissage
        ListeLignes.Add(New LigneRationnement(poidsD, -2, GmqD)) ' Debut
        ' Midpoints are rounded by CInt, which sends halves to the even integer: weights 301 and
        ' 500 average 400.5, stored as 400.
        ListeLignes.Add(New LigneRationnement(CInt((poidsR + poidsD) / 2), -1, CInt((GmqR + GmqD) / 2))) ' Milieu 1
        ' This row sits at index 2, which CalculerRationnement never changes and VerifierCoherence
        ' compares with the second period.
        ListeLignes.Add(New LigneRationnement(poidsR, 0, GmqR)) ' Reference
        ListeLignes.Add(New LigneRationnement(CInt((poidsG + poidsR) / 2), 1, CInt((GmqG + GmqR) / 2))) ' Milieu 2
        ListeLignes.Add(New LigneRationnement(poidsG, 2, GmqG)) ' Finition

        ' Assigning through the property runs InitialiserDonneesRation on this list.
        Me.ListeProduitsReference = referenceEtape.Donnees.ListeProduitCumulee

        If Not IsNothing(selectionEtape.ListeNiveauCI) Then
            ' Level index 2 is read only when at least three CI levels exist; otherwise
            ' ListeProduitsEnCours stays the empty list it was initialised with.
            If selectionEtape.ListeNiveauCI.Count > 2 Then
                Dim ListeProduitsSupprimer As New List(Of Integer)
                ListeProduitsEnCours = selectionEtape.ListeNiveauCI(2).Donnees.ListeProduitCalcul

                ' Codes found in both lists are collected first and removed afterwards, since
                ' removing from a List while enumerating it with For Each throws.
                For Each produit In ListeProduitsEnCours
                    For Each produitref In ListeProduitsReference
                        If produit.Code_produit = produitref.Code_produit Then
                            ListeProduitsSupprimer.Add(produit.Code_produit)
                        End If
                    Next
                Next

                If ListeProduitsSupprimer.Count > 0 Then
                    ListeProduitsEnCours.RemoveAll(Function(x) (ListeProduitsSupprimer.Contains(x.Code_produit)))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prepares every row's own ration in two passes: first the reference-weight row, then the
    ''' others. With chargement the first pass rebuilds ListeProduitsReference, and so MSFI and the
    ''' percentages, which the second pass uses. Each row gets a clone of RationEnCours whose
    ''' etape85 step takes the Donnees of the CI level matching the row's CodeNiveauCI, with its GMQ
    ''' criterion set to the row's GMQ. chargement True keeps quantities already stored on the other
    ''' rows; False refills their MSFI and mineral quantities from the reference. Always returns
    ''' True.
    ''' </summary>
    Public Function InitialiserRationnement(ByVal chargement As Boolean) As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim i As Integer = 1
        Me.ListeBilan = New BilanRationnementCollection

        ' This step is chosen by Numero 8.5, while each row's own step is chosen by code etape85.
        Dim selectionEtape As EtapeCalcul = (From source In RationEnCours.ListeEtapesCalcul Where source.Numero = 8.5 Select source).SingleOrDefault

        Dim ListeMSTIReference As New List(Of Single)
        Dim ListeMSTIMelange As New List(Of Single)
        Dim ListeUFLReference As New List(Of Single)
        Dim ListeUFLMelange As New List(Of Single)
        Dim ListeUFVReference As New List(Of Single)

        For i = 0 To ListeLignes.Count - 1
            ' Poids is compared exactly with PoidsReference. If no row matches, this pass does
            ' nothing; if two periods share that weight, both rows pass here.
            If ListeLignes(i).Poids = PoidsReference Then

                ListeLignes(i).RationLigne = Me.RationEnCours.Clone

                ListeLignes(i).RationLigne.EtapeEnCours = ListeLignes(i).RationLigne.ListeEtapesCalcul.Where(Function(source) source.Code_etape_calcul = Declarations.CodesEtapesCalcul.etape85).SingleOrDefault

                ' SingleOrDefault returns Nothing when no level carries the row's code, and
                ' reading Donnees from it then throws a NullReferenceException.
                ListeLignes(i).RationLigne.EtapeEnCours.Donnees = (From source As NiveauCI In selectionEtape.ListeNiveauCI
                                                                   Where source.Code_niveau_CI = ListeLignes(i).CodeNiveauCI
                                                                   Select source).SingleOrDefault.Donnees
                ListeLignes(i).RationLigne.InitSystemeProteique(ListeLignes(i).RationLigne.EtapeEnCours.Donnees)

                Dim gmqCritere As CalculCritere = (From source In ListeLignes(i).RationLigne.CriteresViewModel.ListeCalculCritere Where source.Code_critere = CodesCriteres.GMQ Select source).SingleOrDefault
                gmqCritere.Valeur = ListeLignes(i).GMQ

                ListeMSTIReference.Add(selectionEtape.Donnees.Besoins.MSTI)
                ListeUFVReference.Add(selectionEtape.Donnees.Besoins.UFL)

                If chargement Then
                    ' On load the reference list becomes CloneListe of the reference row's
                    ' cumulated products, and ListeProduitsEnCours becomes that row's
                    ' ListeProduitCalcul. The RemoveAll then drops the ListeProduitCalcul products
                    ' from the reference list in place, after the setter has already computed the
                    ' totals on the list as assigned.
                    ListeProduitsReference = CloneListe(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee)

                    For Each produit In ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul
                        ListeProduitsReference.RemoveAll(Function(x) (x.Code_produit = produit.Code_produit))
                    Next

                    ListeProduitsEnCours = ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul
                End If

                InitialiserLigneRation(ListeLignes(i), gmqCritere.Valeur)
                ListeLignes(i).RationLigne.RecalculeTout()
            End If
        Next

        For i = 0 To ListeLignes.Count - 1
            ' Second pass for every other row; SetCriteres puts the row's own Poids into the
            ' clone's PoidsVif criterion.
            If ListeLignes(i).Poids <> PoidsReference Then
                ListeLignes(i).RationLigne = Me.RationEnCours.Clone

                ListeLignes(i).RationLigne.EtapeEnCours = ListeLignes(i).RationLigne.ListeEtapesCalcul.Where(Function(source) source.Code_etape_calcul = Declarations.CodesEtapesCalcul.etape85).SingleOrDefault

                ListeLignes(i).RationLigne.EtapeEnCours.Donnees = (From source As NiveauCI In selectionEtape.ListeNiveauCI
                                                                   Where source.Code_niveau_CI = ListeLignes(i).CodeNiveauCI
                                                                   Select source).SingleOrDefault.Donnees

                Dim gmqCritere As CalculCritere = (From source In ListeLignes(i).RationLigne.CriteresViewModel.ListeCalculCritere Where source.Code_critere = CodesCriteres.GMQ Select source).SingleOrDefault
                gmqCritere.Valeur = ListeLignes(i).GMQ

                SetCriteres(ListeLignes(i))

                If Not IsNothing(gmqCritere) Then
                    ' On load only the needs are recomputed and stored quantities stay. Otherwise
                    ' RemplirQuantites also overwrites the MSFI and mineral quantities from the
                    ' reference.
                    If chargement Then
                        InitialiserLigneRation(ListeLignes(i), gmqCritere.Valeur)
                    Else
                        Call InitialiserLigneRation(ListeLignes(i), gmqCritere.Valeur)
                        RemplirQuantites(ListeLignes(i))
                    End If
                End If

                ListeLignes(i).RationLigne.RecalculeTout()
            End If
        Next

        ConvertirRationToTable()

        Return True
    End Function

    ''' <summary>
    ''' Writes the row's Poids into the PoidsVif criterion of its ration; a ration without that
    ''' criterion is left unchanged.
    ''' </summary>
    Private Sub SetCriteres(ByVal ligne As LigneRationnement)
        Dim rationPoids As CalculCritere = (From source In ligne.RationLigne.CriteresViewModel.ListeCalculCritere Where source.Code_critere = CodesCriteres.PoidsVif Select source).SingleOrDefault
        If Not IsNothing(rationPoids) Then
            rationPoids.Valeur = ligne.Poids
        End If
    End Sub

    ''' <summary>
    ''' Aligns every row's product lists with the ration's current etape85 product list. Products
    ''' missing from a row are added as clones to both of its lists, and products the ration no
    ''' longer has are removed from both. On the reference row the added products start with
    ''' Quantite_MB 0; on other rows they keep the ration's value. ListeProduitsEnCours is then
    ''' replaced by CloneListe of the ration's full list and the grid is rebuilt. Always returns
    ''' True.
    ''' </summary>
    Public Function RafraichitListeProduits() As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim i As Integer = 0
        ' fastConvert is set once any row loses a product and is not reset inside the loop, so
        ' that row and every later one are recalculated.
        Dim fastConvert As Boolean = False

        For Each ligne As LigneRationnement In ListeLignes

            Dim listeSuppression As New List(Of Integer)

            For Each produitCalcul As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul
                Dim existeProduitReference As Boolean = False

                For a = 0 To ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul.Count - 1
                    If produitCalcul.Code_produit = ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul.Item(a).Code_produit Then
                        existeProduitReference = True
                    End If
                Next

                ' Adding to both lists keeps ListeProduitCalcul and ListeProduitCumulee aligned
                ' for RafraichitLigne and CalculeLisage, which read them by code and by index.
                If Not existeProduitReference Then
                    ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul.Add(produitCalcul.Clone)
                    ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Add(produitCalcul.Clone)

                    If ligne.Poids = PoidsReference Then
                        ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul.Last.Quantite_MB = 0
                        ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Last.Quantite_MB = 0
                    End If
                End If
            Next


            For Each produitcalcul In ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul
                Dim existeProduitReference As Boolean = False

                For a = 0 To RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count - 1
                    If produitcalcul.Code_produit = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Item(a).Code_produit Then
                        existeProduitReference = True
                    End If
                Next

                If Not existeProduitReference Then
                    listeSuppression.Add(produitcalcul.Code_produit)
                    fastConvert = True
                End If
            Next

            ' Removal happens after the scan, because removing inside the For Each over the same
            ' list would throw.
            ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul.RemoveAll(Function(x) (listeSuppression.Contains(x.Code_produit)))
            ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.RemoveAll(Function(x) (listeSuppression.Contains(x.Code_produit)))

            If fastConvert Then
                ligne.RationLigne.RecalculeTout()
            End If
        Next

        Me.ListeProduitsEnCours = CloneListe(RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul)

        ConvertirRationToTable()

        Return True
    End Function

    ''' <summary>
    ''' Runs the balancing steps in the order each later step needs. First it fills MSFI and mineral
    ''' quantities, then shares out surplus concentrates, then solves the remaining one or two
    ''' concentrates on end indices 0 and 4. Finally it sets midpoints 1 and 3 to the average of
    ''' their neighbours. Index 2 is never changed, so its quantities serve as the fixed middle.
    ''' Always returns True.
    ''' </summary>
    Public Function CalculerRationnement() As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim i As Integer = 1

        For i = 0 To ListeLignes.Count - 1
            If i <> 2 Then
                RemplirQuantites(ListeLignes(i))
            End If
        Next

        For i = 0 To ListeLignes.Count - 1
            If i = 2 Then
                Continue For
            End If
            CalculePlus2Inconnues(ListeLignes(i))
        Next

        ' Smoothing has to follow this loop, because indices 1 and 3 are averaged from indices 0,
        ' 2 and 4.
        For i = 0 To ListeLignes.Count - 1
            Select Case i
                Case 0, 4
                    CalculeComplementation(ListeLignes(i))
                Case 2

            End Select
        Next

        For i = 0 To ListeLignes.Count - 1
            Select Case i
                Case 1, 3
                    CalculeLisage(i)
            End Select
        Next

        ConvertirRationToTable()

        Return True
    End Function

    ''' <summary>
    ''' Handles a row with more than two empty concentrates, that is products neither MSFI nor
    ''' mineral whose Quantite_MS is Nothing. MSTITotal is the row's MSTI minus the MS already given
    ''' to MSFI and minerals. UFLTotal sums the reference Quantite_MS of every concentrate in the
    ''' row. The two largest empty concentrates are left for CalculeComplementation; each other one
    ''' gets MSTITotal times its share of UFLTotal.
    ''' </summary>
    Private Sub CalculePlus2Inconnues(ByVal ligne As LigneRationnement)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim selectionEtape As EtapeCalcul = ligne.RationLigne.EtapeEnCours

        Dim compteur As Integer = 0
        Dim listeProduitsAvecQuantiteNulle As New List(Of ProduitCalcul)
        Dim listeProduitsAvecQuantite As New List(Of ProduitCalcul)

        Dim totalMSRation As Single = 0
        Dim totalMSReference As Single = 0
        Dim MSTITotal As Single = 0
        Dim UFLTotal As Single = 0

        For Each produit In selectionEtape.Donnees.ListeProduitCumulee
            If Not produit.ProduitX.EstUnTypeMSFI And Not produit.ProduitX.EstUnTypeMineral Then
                If IsNothing(produit.Quantite_MS) Then
                    compteur += 1
                    listeProduitsAvecQuantiteNulle.Add(produit)
                End If

                UFLTotal += Val((From source In ListeProduitsReference Where source.Code_produit = produit.Code_produit Select source.Quantite_MS).SingleOrDefault)
            Else

                totalMSRation += Val(produit.Quantite_MS)
                totalMSReference += Val((From source In ListeProduitsReference Where source.Code_produit = produit.Code_produit Select source.Quantite_MS).SingleOrDefault)

            End If
        Next

        MSTITotal = ligne.MSTI - totalMSRation
        ' Every product is first marked for smoothing, so only the products set below end up
        ' excluded, whatever an earlier run left.
        For Each produitcalcul In ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul
            produitcalcul.CalculerLisage = True
        Next
        For Each produitcalcul In ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee
            produitcalcul.CalculerLisage = True
        Next

        If compteur > 2 Then
            Dim listeProduitMSFKMAF As New List(Of ProduitCalcul)
            For Each produit In listeProduitsAvecQuantiteNulle

                ' An empty product's reference entry is used when it exists, otherwise its entry
                ' in ListeProduitsEnCours; a product in neither list is left out of the ranking.
                Dim produitCalculRef As ProduitCalcul = (From source In ListeProduitsReference Where source.Code_produit = produit.Code_produit Select source).FirstOrDefault

                If Not IsNothing(produitCalculRef) Then
                    listeProduitMSFKMAF.Add(produitCalculRef)
                Else
                    Dim produitCalculAutre As ProduitCalcul = (From source In Me.ListeProduitsEnCours Where source.Code_produit = produit.Code_produit Select source).FirstOrDefault
                    If Not IsNothing(produitCalculAutre) Then
                        listeProduitMSFKMAF.Add(produitCalculAutre)
                    End If
                End If
            Next

            Dim ListeMSFKMAF As New List(Of Single)
            Dim listeProduitMSFKMAFTrier As New List(Of ProduitCalcul)

            ' Sorted by reference or current Quantite_MS, descending, so indices 0 and 1 hold the
            ' two largest.
            listeProduitMSFKMAFTrier = (From sort In listeProduitMSFKMAF Order By sort.Quantite_MS Descending).ToList

            Dim i As Integer
            Dim total As Single = 0
            For i = 0 To ListeProduitsReference.Count - 1
                total += ListeProduitsReference(i).Quantite_MS
            Next

            Dim q As LigneRationnement
            For Each ligneRef In ListeLignes
                If ligneRef.Poids = PoidsReference Then
                    q = ligneRef
                End If
            Next

            listeProduitMSFKMAF = New List(Of ProduitCalcul)
            ' Starting at index 2 skips the two largest products. Example: reference concentrates
            ' of 3, 2 and 1 kg give UFLTotal 6; with MSTITotal 6 the 1 kg product gets 6*1/6 = 1
            ' kg MS in both lists.
            For i = 2 To listeProduitMSFKMAFTrier.Count - 1
                Dim produitS As ProduitCalcul = ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul.Where(Function(source) source.Code_produit = listeProduitMSFKMAFTrier(i).Code_produit).SingleOrDefault
                Dim produitSupplement As ProduitCalcul = ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Where(Function(source) source.Code_produit = listeProduitMSFKMAFTrier(i).Code_produit).FirstOrDefault

                ' When UFLTotal is 0 this Single division yields NaN or infinity instead of
                ' throwing.
                Dim SMS As Single = (listeProduitMSFKMAFTrier(i).Quantite_MS / UFLTotal)

                Dim MSAMix As Single = MSTITotal * SMS
                Dim produitsAlmodifier() As ProduitCalcul = New ProduitCalcul() {produitS, produitSupplement}

                For Each produitAModifier In produitsAlmodifier
                    If Not IsNothing(produitAModifier) Then
                        ' CalculerLisage False keeps CalculeLisage from overwriting this
                        ' share-based value on the midpoint rows.
                        produitAModifier.Quantite_MS = MSAMix
                        produitAModifier.CalculerLisage = False
                    End If
                Next

            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets a midpoint row's concentrate Quantite_MB to the average of the rows before and after
    ''' it, in both product lists, skipping products marked not to be smoothed. Products are matched
    ''' by index, so all three rows must list products in the same order, and noLigne must lie
    ''' between 1 and Count-2. Example: 2 kg on index 0 and 4 kg on index 2 give 3 kg on index 1.
    ''' The final call resolves to the private overload taking a LigneRationnement, which only
    ''' recalculates.
    ''' </summary>
    Public Sub CalculeLisage(ByVal noLigne As Integer)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim ligneMoins1 As LigneRationnement = ListeLignes(noLigne - 1)
        Dim ligneAModif As LigneRationnement = ListeLignes(noLigne)
        Dim ligneplus1 As LigneRationnement = ListeLignes(noLigne + 1)

        For i = 0 To ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul.Count - 1
            If Not ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul(i).ProduitX.EstUnTypeMSFI And Not ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul(i).ProduitX.EstUnTypeMineral Then
                If ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul(i).CalculerLisage = True Then
                    ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul(i).Quantite_MB = (ligneMoins1.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul(i).Quantite_MB + ligneplus1.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul(i).Quantite_MB) / 2
                End If
            End If
        Next
        For i = 0 To ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Count - 1
            If Not ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).ProduitX.EstUnTypeMSFI And Not ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).ProduitX.EstUnTypeMineral Then
                If ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).CalculerLisage = True Then
                    ligneAModif.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).Quantite_MB = (ligneMoins1.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).Quantite_MB + ligneplus1.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee(i).Quantite_MB) / 2
                End If
            End If
        Next

        Me.RafraichitLigne(ligneAModif)
    End Sub

    ''' <summary>
    ''' Reads one grid column back into row numero. Product rows sit at ListeBilan indices 4 to
    ''' Count-3, between the four header rows and the two totals. Column numero is property
    ''' Valeur(numero+1), so numero 2 reads Valeur3. Values go into ListeProduitCumulee by position,
    ''' then into ListeProduitCalcul by code, before the row is recalculated and the grid rebuilt.
    ''' The grid must therefore list products in the row's cumulated order, as
    ''' ConvertirRationToTable builds it.
    ''' </summary>
    Public Sub RafraichitLigne(ByVal numero As Integer)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listeBilanProduits As New List(Of BilanRationnement)

        For i As Integer = 4 To Me.ListeBilan.Count - 3
            listeBilanProduits.Add(Me.ListeBilan.Item(i))
        Next

        Dim ligne As LigneRationnement = Me.ListeLignes.Item(numero)

        For i As Integer = 0 To ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Count - 1
            Dim produit As ProduitCalcul = ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(i)
            Dim bilan As BilanRationnement = listeBilanProduits.Item(i)

            produit.Quantite_MB = listeBilanProduits.Item(i).GetType().GetProperty("Valeur" & (numero + 1)).GetValue(listeBilanProduits.Item(i), Nothing)
        Next

        For Each produit In ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee
            For Each produit2 In ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul
                If produit.Code_produit = produit2.Code_produit Then
                    produit2.Quantite_MB = produit.Quantite_MB
                End If
            Next
        Next

        ligne.RationLigne.RecalculeTout()

        Me.ConvertirRationToTable()

    End Sub

    ''' <summary>
    ''' Solves one or two empty concentrates on an end row so that its supply meets its need in kg
    ''' and UFL. Each empty product starts from its reference MS, or 0 without one. If the row is
    ''' off target in the direction its weight calls for, at most two correction rounds run,
    ''' stopping once both gaps are within 0.05. Rows heavier than the reference only gain over the
    ''' reference quantity, lighter ones only lose, never below zero. Exceptions are logged.
    ''' </summary>
    Private Sub CalculeComplementation(ByVal ligne As LigneRationnement)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim selectionEtape As EtapeCalcul = ligne.RationLigne.EtapeEnCours

        Dim compteur As Integer = 0
        Dim listeProduitsAvecQuantiteNulle As New List(Of ProduitCalcul)
        Dim listeProduitsAvecQuantite As New List(Of ProduitCalcul)

        For Each produit In selectionEtape.Donnees.ListeProduitCumulee
            If Not produit.ProduitX.EstUnTypeMSFI And Not produit.ProduitX.EstUnTypeMineral Then
                If IsNothing(produit.Quantite_MS) Then
                    compteur += 1
                    listeProduitsAvecQuantiteNulle.Add(produit)
                End If
            End If
        Next

        ' With nothing to solve the method leaves before the cursor is changed.
        If compteur = 0 Then
            Exit Sub
        End If

        Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

        Dim besoinTotalKG As Single
        Dim besoinTotalUFL As Single
        Dim apportTotalKG As Single
        Dim apportTotalUFL As Single

        Try
            Dim selectionProduitsAregler = listeProduitsAvecQuantiteNulle

            Dim selectionProduitsAregler2 As New List(Of ProduitCalcul)
            Dim deltaQMSAprendre As New List(Of Single)
            Dim listeApportPouritLignex As New List(Of Single)
            Dim listeBesoinPouritLignex As New List(Of Single)
            Dim listeQMSCumul As New List(Of Single)
            Dim listeDeltaQMS As New List(Of Single)

            Dim produitrefAregler As ProduitCalcul
            Dim produitEnCoursAregler As ProduitCalcul

            Dim i As Integer
            ' These parallel lists share the index of selectionProduitsAregler. listeQMSCumul
            ' holds the starting reference MS, listeDeltaQMS the running change from it, and the
            ' others hold the per-product figures exchanged with the solver.
            For Each produitSupprimer In selectionProduitsAregler
                produitrefAregler = (From source In Me.ListeProduitsReference Where source.Code_produit = produitSupprimer.Code_produit Select source).SingleOrDefault
                If Not IsNothing(produitrefAregler) Then
                    listeQMSCumul.Add(Val(produitrefAregler.Quantite_MS))
                Else
                    listeQMSCumul.Add(0)
                End If
                listeDeltaQMS.Add(0)
                produitEnCoursAregler = (From source In ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee Where source.Code_produit = produitSupprimer.Code_produit Select source).SingleOrDefault
                If Not IsNothing(produitEnCoursAregler) Then
                    ' The product's MS is raised by its reference MS, the starting point the
                    ' corrections below move away from.
                    produitEnCoursAregler.Quantite_MS = Val(produitEnCoursAregler.Quantite_MS) + listeQMSCumul(listeQMSCumul.Count - 1)
                End If
                selectionProduitsAregler2.Add(produitEnCoursAregler)
                listeApportPouritLignex.Add(0)
                listeBesoinPouritLignex.Add(0)
                deltaQMSAprendre.Add(0)
            Next

            ligne.RationLigne.RecalculApportsBesoins()

            ' With two empty products both feed the balance. With one, or with more than two, only
            ' the first does and the second slot receives zeros and Nothing.
            If compteur = 2 Then
                ligne.RationLigne.RenvoieApportBesoinPourCalculEquilibre(
                    besoinTotalKG,
                    besoinTotalUFL,
                    apportTotalKG,
                    apportTotalUFL,
                    listeApportPouritLignex(0),
                    listeBesoinPouritLignex(0),
                    selectionProduitsAregler(0),
                    listeApportPouritLignex(1),
                    listeBesoinPouritLignex(1),
                    selectionProduitsAregler(1),
                    Nothing)
            Else
                ligne.RationLigne.RenvoieApportBesoinPourCalculEquilibre(
                    besoinTotalKG,
                    besoinTotalUFL,
                    apportTotalKG,
                    apportTotalUFL,
                    listeApportPouritLignex(0),
                    listeBesoinPouritLignex(0),
                    selectionProduitsAregler(0),
                    0,
                    0,
                    Nothing,
                    Nothing)
            End If

            ' Correction starts when a row heavier than the reference falls short in kg, when any
            ' row falls short in UFL, or when a lighter row exceeds both needs.
            If ((ligne.Poids > PoidsReference) And apportTotalKG < besoinTotalKG) Or apportTotalUFL < besoinTotalUFL Or ((ligne.Poids < PoidsReference) And apportTotalKG > besoinTotalKG And apportTotalUFL > besoinTotalUFL) Then

                Dim compteur1 As Integer = 1
                Dim ratio As Single

                ' At most two rounds, since compteur1 starts at 1 and must stay below 3; the loop
                ' also stops once both the kg and UFL gaps are within 0.05.
                While (Math.Abs(besoinTotalKG - apportTotalKG) > 0.05 Or Math.Abs(besoinTotalUFL - apportTotalUFL) > 0.05) And compteur1 < 3
                    ' While the row is still off target in its direction, the solver computes a
                    ' further change per product; otherwise the accumulated change is scaled back
                    ' in the Else branch.
                    If ((ligne.Poids > PoidsReference) And (apportTotalKG < besoinTotalKG Or apportTotalUFL < besoinTotalUFL)) Or ((ligne.Poids < PoidsReference) And apportTotalKG > besoinTotalKG And apportTotalUFL > besoinTotalUFL) Then
                        If ligne.Poids > PoidsReference Then
                            If compteur = 1 Then
                                Ration.CouvrirAvecUnProduit(
                                    deltaQMSAprendre(0),
                                    besoinTotalKG,
                                    besoinTotalUFL,
                                    apportTotalKG,
                                    apportTotalUFL,
                                    listeApportPouritLignex(0),
                                    listeBesoinPouritLignex(0))
                            Else
                                Ration.CouvrirAvecDeuxProduits(
                                    deltaQMSAprendre(0),
                                    deltaQMSAprendre(1),
                                    besoinTotalKG,
                                    besoinTotalUFL,
                                    apportTotalKG,
                                    apportTotalUFL,
                                    listeApportPouritLignex(0),
                                    listeApportPouritLignex(1),
                                    listeBesoinPouritLignex(0),
                                    listeBesoinPouritLignex(1))
                            End If
                        Else
                            ' For lighter rows supply and need are passed in swapped positions, so
                            ' the same solver yields the amount to remove.
                            If compteur = 1 Then
                                Ration.CouvrirAvecUnProduit(
                                    deltaQMSAprendre(0),
                                    apportTotalKG,
                                    apportTotalUFL,
                                    besoinTotalKG,
                                    besoinTotalUFL,
                                    listeApportPouritLignex(0),
                                    listeBesoinPouritLignex(0))
                            Else
                                Ration.CouvrirAvecDeuxProduits(
                                    deltaQMSAprendre(0),
                                    deltaQMSAprendre(1),
                                    apportTotalKG,
                                    apportTotalUFL,
                                    besoinTotalKG,
                                    besoinTotalUFL,
                                    listeApportPouritLignex(0),
                                    listeApportPouritLignex(1),
                                    listeBesoinPouritLignex(0),
                                    listeBesoinPouritLignex(1))
                            End If
                        End If
                        ' Heavier rows add the change and may not drop below the reference
                        ' quantity; lighter rows subtract it and may not rise above. Either way
                        ' the total may not fall below zero: a reference of 2.0 kg with a removal
                        ' of 3 gives a change of -3, clamped to -2, so 0 kg.
                        For i = 0 To compteur - 1
                            If ligne.Poids > PoidsReference Then
                                listeDeltaQMS(i) = listeDeltaQMS(i) + deltaQMSAprendre(i)
                                If listeDeltaQMS(i) < 0 Then listeDeltaQMS(i) = 0
                            Else
                                listeDeltaQMS(i) = listeDeltaQMS(i) - deltaQMSAprendre(i)
                                If listeDeltaQMS(i) > 0 Then listeDeltaQMS(i) = 0
                            End If

                            If listeQMSCumul(i) + listeDeltaQMS(i) < 0 Then listeDeltaQMS(i) = -1 * listeQMSCumul(i)

                            selectionProduitsAregler(i).Quantite_MS = listeQMSCumul(i) + listeDeltaQMS(i)
                            selectionProduitsAregler2(i).Quantite_MS = listeQMSCumul(i) + listeDeltaQMS(i)
                        Next
                    Else
                        ' The accumulated change is scaled by a supply/need ratio. A heavier row
                        ' takes the larger of need/supply in kg and in UFL. A lighter row takes
                        ' the smaller of supply/need. Example, heavier row: kg need 10 and supply
                        ' 12, UFL need 8 and supply 8.8, give 0.83 and 0.91, so 0.91.
                        If ligne.Poids > PoidsReference Then
                            ratio = besoinTotalKG / apportTotalKG
                            If besoinTotalUFL / apportTotalUFL > ratio Then
                                ratio = besoinTotalUFL / apportTotalUFL
                            End If
                        Else
                            ratio = apportTotalKG / besoinTotalKG
                            If apportTotalUFL / besoinTotalUFL < ratio Then
                                ratio = apportTotalUFL / besoinTotalUFL
                            End If
                        End If
                        For i = 0 To compteur - 1
                            listeDeltaQMS(i) = listeDeltaQMS(i) * ratio

                            If listeQMSCumul(i) + listeDeltaQMS(i) < 0 Then listeDeltaQMS(i) = -1 * listeQMSCumul(i)
                        Next
                    End If
                    ' Both list entries of each product get the new quantity before recalculating;
                    ' supplies and needs are then fetched again for the next round's test.
                    For i = 0 To compteur - 1
                        selectionProduitsAregler(i).Quantite_MS = listeQMSCumul(i) + listeDeltaQMS(i)
                        selectionProduitsAregler2(i).Quantite_MS = listeQMSCumul(i) + listeDeltaQMS(i)
                    Next

                    ligne.RationLigne.RecalculApportsBesoins()

                    If compteur = 2 Then
                        ligne.RationLigne.RenvoieApportBesoinPourCalculEquilibre(
                            besoinTotalKG,
                            besoinTotalUFL,
                            apportTotalKG,
                            apportTotalUFL,
                            listeApportPouritLignex(0),
                            listeBesoinPouritLignex(0),
                            selectionProduitsAregler(0),
                            listeApportPouritLignex(1),
                            listeBesoinPouritLignex(1),
                            selectionProduitsAregler(1),
                            Nothing)
                    Else
                        ligne.RationLigne.RenvoieApportBesoinPourCalculEquilibre(
                            besoinTotalKG,
                            besoinTotalUFL,
                            apportTotalKG,
                            apportTotalUFL,
                            listeApportPouritLignex(0),
                            listeBesoinPouritLignex(0),
                            selectionProduitsAregler(0),
                            0,
                            0,
                            Nothing,
                            Nothing)
                    End If

                    compteur1 += 1
                End While
                ' The last accumulated change is written again and the whole ration recalculated,
                ' so the row holds the final quantities even when the loop stopped on its round
                ' limit.
                For i = 0 To compteur - 1
                    selectionProduitsAregler(i).Quantite_MS = listeQMSCumul(i) + listeDeltaQMS(i)
                    selectionProduitsAregler2(i).Quantite_MS = listeQMSCumul(i) + listeDeltaQMS(i)
                Next

                ligne.RationLigne.RecalculeTout()

            End If


        Catch ex As Exception
            ' The cursor is restored here and again after the Try block, so every path past the
            ' early exit returns it to the arrow.
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Overload taking a row object: it recalculates the row's ration without reading the grid or
    ''' rebuilding it. CalculeLisage and EffacerValeurs call this one.
    ''' </summary>
    Private Sub RafraichitLigne(ByVal ligne As LigneRationnement)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ligne.RationLigne.RecalculeTout()
    End Sub

    ''' <summary>
    ''' Rebuilds ListeBilan and keeps each group's expanded state, taken from rows 0, 2, 4 and
    ''' Count-2 for groups 1 to 4. Row order: GMQ and MSTI, then UFV and MA-Eff or PMS per kg MS,
    ''' then one row per product (reference products first, then current ones), then Total MS and
    ''' Total MB. Row i of ListeLignes fills column Valeur(i+1). With fewer than five existing rows
    ''' all four groups start expanded.
    ''' </summary>
    Public Sub ConvertirRationToTable()
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim i As Integer = 1

        Dim listeExpanded As New List(Of Boolean)

        If Not IsNothing(ListeBilan) AndAlso ListeBilan.Count >= 5 Then
            listeExpanded.Add(ListeBilan.Item(0).Expanded)
            listeExpanded.Add(ListeBilan.Item(2).Expanded)
            listeExpanded.Add(ListeBilan.Item(4).Expanded)
            listeExpanded.Add(ListeBilan.Item(ListeBilan.Count - 2).Expanded)
        Else
            i = 0
            Do
                listeExpanded.Add(True)
                i += 1
            Loop Until i > 3
        End If

        Me.ListeBilan = New BilanRationnementCollection

        Dim MSTIReference As New List(Of Single)
        Dim MSTIMelange As New List(Of Single)
        Dim UFLReference As New List(Of Single)
        Dim UFLMelange As New List(Of Single)
        Dim UFVReference As New List(Of Single)

        Dim listeBilanTotalMS As New List(Of Single)
        Dim listeBilanTotalMB As New List(Of Single)

        Dim TotalMSRef As Single = 0
        Dim TotalMBRef As Single = 0

        Dim PeriodeGMQ As New BilanRationnement(2, listeExpanded(1), Traduire("UFV / Kg MS", False, False, ""))
        Dim PeriodeMA As BilanRationnement
        ' The second density row follows the protein system chosen in the ration's corrections.
        If Me.RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.MAEff Then
            PeriodeMA = New BilanRationnement(2, listeExpanded(1), Traduire("MA-Eff / Kg MS", False, False, ""))
        Else
            PeriodeMA = New BilanRationnement(2, listeExpanded(1), Traduire("PMS / Kg MS", False, False, ""))
        End If

        Dim MSTI As New BilanRationnement(1, listeExpanded(0), Traduire("MSTI (kg)", False, False, ""))
        Dim GMQ As New BilanRationnement(1, listeExpanded(0), Traduire("GMQ (g/j)", False, False, ""))
        Dim valeurMAT As NutrimentCalcul
        Dim valeurMATSwith As NutrimentCalcul

        For i = 0 To ListeLignes.Count - 1
            valeurMAT = (From source In ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours Where source.Code_nutriment = CodesNutriments.UFV Select source).SingleOrDefault

            valeurMATSwith = (From source In ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours Where source.Code_nutriment = Me.RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT.Item(0) Select source).SingleOrDefault

            If Not IsNothing(valeurMAT) Then
                PeriodeGMQ.GetType().GetProperty("Valeur" & (i + 1)).SetValue(PeriodeGMQ, valeurMAT.Valeur, Nothing)
            Else
                PeriodeGMQ.GetType().GetProperty("Valeur" & (i + 1)).SetValue(PeriodeGMQ, Nothing, Nothing)
            End If

            If Not IsNothing(valeurMATSwith) Then
                PeriodeMA.GetType().GetProperty("Valeur" & (i + 1)).SetValue(PeriodeMA, valeurMATSwith.Valeur, Nothing)
            Else
                PeriodeMA.GetType().GetProperty("Valeur" & (i + 1)).SetValue(PeriodeMA, Nothing, Nothing)
            End If

            MSTI.GetType().GetProperty("Valeur" & (i + 1)).SetValue(MSTI, ListeLignes(i).MSTI, Nothing)
            ' The cell shows the row's computed MSTI need but turns red when the ration's MSTI
            ' supply exceeds its MSTI need by more than 0.5.
            If ListeLignes(i).RationLigne.EtapeEnCours.Donnees.Apports.MSTI > ListeLignes(i).RationLigne.EtapeEnCours.Donnees.Besoins.MSTI + 0.5 Then
                MSTI.ListeCouleurs(i) = "Red"
            Else
                MSTI.ListeCouleurs(i) = "Green"
            End If

            GMQ.GetType().GetProperty("Valeur" & (i + 1)).SetValue(GMQ, ListeLignes(i).GMQ, Nothing)

            listeBilanTotalMS.Add(0)
            listeBilanTotalMB.Add(0)
        Next

        Me.ListeBilan.Add(GMQ)
        Me.ListeBilan.Add(MSTI)
        Me.ListeBilan.Add(PeriodeGMQ)
        Me.ListeBilan.Add(PeriodeMA)

        Dim j As Integer = 0
        Dim totalAuxingredientsIsNull As Integer = 0
        Dim maxqms As Single = 0

        ' Products are walked through the lists of the ration's own TableauRationnement, with j as
        ' the shared index into each row's ListeProduitCumulee, so that list must hold reference
        ' products first, then current ones. Besides the per-row totals, this records the
        ' reference row's MS and MB totals and, in totalAuxingredientsIsNull, the index of its
        ' product with the most MS.
        For Each ListProduit In {RationEnCours.TableauRationnement.ListeProduitsReference, RationEnCours.TableauRationnement.ListeProduitsEnCours}
            For Each produit As ProduitCalcul In ListProduit
                For i = 0 To ListeLignes.Count - 1
                    If ListeLignes(i).Poids = PoidsReference Then
                        TotalMSRef += Val(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MS)
                        TotalMBRef += Val(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MB)
                        If maxqms < Val(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MS) Then
                            totalAuxingredientsIsNull = j
                            maxqms = Val(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MS)
                        End If
                    End If

                    listeBilanTotalMS(i) += Val(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MS)
                    listeBilanTotalMB(i) += Val(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MB)
                Next
                j += 1
            Next
        Next

        ' ratio scales the reference row's MB to the mix size: Melange 1000 over 40 kg MB gives
        ' 25, so a 10 kg product shows 250. With no MB the ratio stays 0 and every product's mix
        ' quantity is 0.
        Dim ratio As Single = 0
        If TotalMBRef > 0 Then
            ratio = Me.Melange / TotalMBRef
        End If

        j = 0
        Dim totalXMix As Single = 0

        For Each ListProduit In {RationEnCours.TableauRationnement.ListeProduitsReference, RationEnCours.TableauRationnement.ListeProduitsEnCours}
            For Each produit As ProduitCalcul In ListProduit
                Dim mix As BilanRationnement
                mix = New BilanRationnement(3, CBool(listeExpanded(2)), produit.ProduitCalculInfoX.Nom_produit)
                Dim qteV As Single = 0

                For i = 0 To ListeLignes.Count - 1
                    mix.GetType().GetProperty("Valeur" & (i + 1)).SetValue(mix, ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MB, Nothing)
                    If ListeLignes(i).Poids = PoidsReference Then
                        qteV = Val(ListeLignes(i).RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee.Item(j).Quantite_MB)
                    End If
                Next

                ' Rounded to one decimal; the rounding remainder is settled against Melange
                ' further down.
                mix.QuantiteMelange = Math.Round(qteV * ratio, 1)
                totalXMix += mix.QuantiteMelange
                mix.IsEnabled = True
                Me.ListeBilan.Add(mix)

                j += 1
            Next
        Next

        Dim Aingredient As New BilanRationnement(4, CBool(listeExpanded(3)), Traduire("Total MS", False, False, ""))
        Dim Aingredientfondraison As New BilanRationnement(4, CBool(listeExpanded(3)), Traduire("Total MB", False, False, ""))

        For i = 0 To ListeLignes.Count - 1
            Aingredient.GetType().GetProperty("Valeur" & (i + 1)).SetValue(Aingredient, listeBilanTotalMS(i), Nothing)
            Aingredientfondraison.GetType().GetProperty("Valeur" & (i + 1)).SetValue(Aingredientfondraison, listeBilanTotalMB(i), Nothing)
        Next

        ' Total MS is scaled by the same ratio but not rounded.
        Aingredient.QuantiteMelange = (TotalMSRef * ratio)
        Aingredientfondraison.QuantiteMelange = totalXMix
        ' When the rounded mix quantities do not add up to Melange, the difference goes to the row
        ' of the product with the most MS, found at its index plus the four header rows, and Total
        ' MB is set to Melange. Example: three rows of 333.3 sum to 999.9 for a Melange of 1000,
        ' so that product gets about 0.1 more.
        If Aingredientfondraison.QuantiteMelange <> Me.Melange Then
            If ListeBilan.Count > (totalAuxingredientsIsNull + 4) Then
                ListeBilan.Item(totalAuxingredientsIsNull + 4).QuantiteMelange = ListeBilan.Item(totalAuxingredientsIsNull + 4).QuantiteMelange + (Me.Melange - Aingredientfondraison.QuantiteMelange)
                Aingredientfondraison.QuantiteMelange = Me.Melange

            End If
        End If

        ListeBilan.Add(Aingredient)
        ListeBilan.Add(Aingredientfondraison)

    End Sub

    ''' <summary>
    ''' Clears entered values on every non-reference row, then recalculates each row and rebuilds
    ''' the grid. At reference positions of ListeProduitCumulee, MSFI products are recomputed from
    ''' the row's MSFIkgMS as in RemplirQuantites, concentrates lose their MB and minerals are kept.
    ''' Positions past the reference products lose their MB. Every ListeProduitCalcul entry and its
    ''' cumulated counterpart then lose their MB too.
    ''' </summary>
    Public Sub EffacerValeurs()
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim ligneEnCours As LigneRationnement
        Dim compteur As Integer

        Try
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            For Each ligneEnCours In ListeLignes
                If ligneEnCours.Poids <> Me.PoidsReference Then
                    compteur = 0

                    For Each produitCumule In ligneEnCours.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee
                        ' compteur tracks the position so the MSFI share can read the matching
                        ' reference product, which requires the row to list reference products
                        ' first.
                        If compteur >= Me.ListeProduitsReference.Count Then
                            produitCumule.Quantite_MB = Nothing
                        Else
                            If produitCumule.ProduitX.EstUnTypeMSFI Then
                                produitCumule.Quantite_MS = ligneEnCours.MSFIkgMS * (Me.ListeProduitsReference().Item(compteur).Quantite_MS / Me.MSFI)

                            ElseIf Not produitCumule.ProduitX.EstUnTypeMSFI And Not produitCumule.ProduitX.EstUnTypeMineral Then
                                produitCumule.Quantite_MB = Nothing
                            End If
                        End If

                        compteur += 1
                    Next

                    For Each produitCalcul In ligneEnCours.RationLigne.EtapeEnCours.Donnees.ListeProduitCalcul
                        produitCalcul.Quantite_MB = Nothing

                        Dim produit As ProduitCalcul = (From source In ligneEnCours.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee Where source.Code_produit = produitCalcul.Code_produit Select source).SingleOrDefault
                        produit.Quantite_MB = Nothing
                    Next

                    ' Resolves to the private overload taking a LigneRationnement, so only the
                    ' ration is recalculated here; the grid is rebuilt once after the loop.
                    Me.RafraichitLigne(ligneEnCours)
                End If
            Next

            ConvertirRationToTable()
        Catch ex As Exception
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Returns False as soon as something differs from the given ration: its PoidsVif against
    ''' PoidsReferenceRation, the Poids or GMQ of indices 0, 2 and 4 against its periods 0, 1 and 2,
    ''' or the reference product lists in presence, count, or code and MS at any index. Two absent
    ''' product lists count as equal.
    ''' </summary>
    Public Function VerifierCoherence(ByVal rationAVerifier As Ration) As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim critereReference As CalculCritere = (From source In rationAVerifier.CriteresViewModel.ListeCalculCritere Where source.Code_critere = CodesCriteres.PoidsVif Select source).SingleOrDefault

        If IsNothing(critereReference) OrElse Not critereReference.Valeur = Me.PoidsReferenceRation Then
            Return False
        End If

        ' Periods are read by list position here, while the constructor picked them by
        ' Code_periode_engraissement; the two agree only when the list is ordered 1, 2, 3.
        If Me.ListeLignes.Item(0).Poids <> rationAVerifier.PeriodeEngraissementViewModel.ListePeriodesEngraissement.Item(0).PV Then
            Return False
        End If

        If Me.ListeLignes.Item(0).GMQ <> rationAVerifier.PeriodeEngraissementViewModel.ListePeriodesEngraissement.Item(0).GMQ Then
            Return False
        End If

        If Me.ListeLignes.Item(2).Poids <> rationAVerifier.PeriodeEngraissementViewModel.ListePeriodesEngraissement.Item(1).PV Then
            Return False
        End If

        If Me.ListeLignes.Item(2).GMQ <> rationAVerifier.PeriodeEngraissementViewModel.ListePeriodesEngraissement.Item(1).GMQ Then
            Return False
        End If

        If Me.ListeLignes.Item(4).Poids <> rationAVerifier.PeriodeEngraissementViewModel.ListePeriodesEngraissement.Item(2).PV Then
            Return False
        End If

        If Me.ListeLignes.Item(4).GMQ <> rationAVerifier.PeriodeEngraissementViewModel.ListePeriodesEngraissement.Item(2).GMQ Then
            Return False
        End If

        Dim referenceEtape As EtapeCalcul = (From source In rationAVerifier.ListeEtapesCalcul Where source.Code_etape_calcul = EtapeEnCours.NOURRISAGE Select source).SingleOrDefault

        ' The first two Nothing checks reject a list present on one side only, and the third
        ' accepts both absent, so the count comparison below only runs with two lists.
        If IsNothing(referenceEtape.Donnees.ListeProduitCumulee) And Not IsNothing(Me.ListeProduitsReference) Then
            Return False
        End If

        If IsNothing(Me.ListeProduitsReference) And Not IsNothing(referenceEtape.Donnees.ListeProduitCumulee) Then
            Return False
        End If

        If IsNothing(referenceEtape.Donnees.ListeProduitCumulee) And IsNothing(Me.ListeProduitsReference) Then
            Return True
        End If

        If referenceEtape.Donnees.ListeProduitCumulee.Count <> Me.ListeProduitsReference.Count Then
            Return False
        End If

        For i As Integer = 0 To referenceEtape.Donnees.ListeProduitCumulee.Count - 1

            If referenceEtape.Donnees.ListeProduitCumulee.Item(i).Code_produit <> Me.ListeProduitsReference.Item(i).Code_produit Then
                Return False
            End If

            ' MS is compared exactly, so any change in a reference quantity counts as a mismatch.
            If referenceEtape.Donnees.ListeProduitCumulee.Item(i).Quantite_MS <> Me.ListeProduitsReference.Item(i).Quantite_MS Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Copies the ration's actions, codes, corrections, indicators, nutrient lists and product info
    ''' onto every row's own ration, then writes each row's Poids into its PoidsVif criterion with
    ''' SetCriteres. Each row's RationLigne must already be assigned.
    ''' </summary>
    Public Sub RecopierDonneesCalcul(ByVal rationACopier As Ration)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        For Each ligne In Me.ListeLignes

            ligne.RationLigne.ActionCalculViewModel.ActionExcelflore = rationACopier.ActionCalculViewModel.ActionExcelflore
            ligne.RationLigne.Plan_rationnement = rationACopier.Plan_rationnement
            ligne.RationLigne.ActionCalculViewModel.ActionProficell = rationACopier.ActionCalculViewModel.ActionProficell
            ligne.RationLigne.ActionCalculViewModel.ActionSandibpro = rationACopier.ActionCalculViewModel.ActionSandibpro
            ligne.RationLigne.ActionCalculViewModel.ActionTwinboost = rationACopier.ActionCalculViewModel.ActionTwinboost
            ligne.RationLigne.ActionCalculViewModel.ActionCarnelite = rationACopier.ActionCalculViewModel.ActionCarnelite
            ligne.RationLigne.Code_niveau = rationACopier.Code_niveau
            ligne.RationLigne.Code_production = rationACopier.Code_production
            ligne.RationLigne.Code_race = rationACopier.Code_race
            ligne.RationLigne.CoefficientHeterogenite = rationACopier.CoefficientHeterogenite
            ligne.RationLigne.CorrectionViewModel.CorrectionsCalcul = rationACopier.CorrectionViewModel.CorrectionsCalcul
            ligne.RationLigne.Dispersion_elevee = rationACopier.Dispersion_elevee
            ligne.RationLigne.CorrectionViewModel.CorrectionsCalcul = CloneObjet(rationACopier.CorrectionViewModel.CorrectionsCalcul)
            ligne.RationLigne.IndicateurViewModel = CloneObjet(rationACopier.IndicateurViewModel)
            ligne.RationLigne.ListeNutrimentsCalcul = CloneListe(rationACopier.ListeNutrimentsCalcul)
            ligne.RationLigne.ListeNutrimentsEnCours = CloneListe(rationACopier.ListeNutrimentsEnCours)
            ligne.RationLigne.ListeNutrimentsSansMinerauxCalcul = CloneListe(rationACopier.ListeNutrimentsSansMinerauxCalcul)
            ligne.RationLigne.ListeProduitCalculInfo = CloneListe(rationACopier.ListeProduitCalculInfo)

            SetCriteres(ligne)

        Next

    End Sub

    Friend Sub RafraichitQuantiteMelange(ByVal qteMelange As Integer)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Melange is read only by ConvertirRationToTable, so rebuilding the grid is enough to
        ' rescale the mix column.
        Me.Melange = qteMelange
        ConvertirRationToTable()
    End Sub

    ''' <summary>
    ''' True when the reference and current lists together hold more than two concentrates, meaning
    ''' products neither MSFI nor mineral. This is the same more-than-two threshold at which
    ''' CalculePlus2Inconnues shares out empty concentrates by reference proportion instead of
    ''' leaving them to the solver. Example: 2 reference and 1 current concentrate give 3, so True.
    ''' </summary>
    Public Function RenvoieAffichegeAvertissement() As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim compteur As Integer = 0

        For Each produit In Me.ListeProduitsReference
            If Not produit.ProduitX.EstUnTypeMSFI And Not produit.ProduitX.EstUnTypeMineral Then
                compteur += 1
            End If
        Next

        For Each produit In Me.ListeProduitsEnCours
            If Not produit.ProduitX.EstUnTypeMSFI And Not produit.ProduitX.EstUnTypeMineral Then
                compteur += 1
            End If
        Next

        If compteur > 2 Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
