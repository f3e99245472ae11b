' Loads the product lines of one ration calculation from the database, restricted to the base
' technician and base region, and hands copies of them to the calculation steps.
' ChargerProduitsCalcul rebuilds ListeProduitCalculInfo and ListeAllProduits and attaches one info
' object to each line. It then fills each step's Donnees lists, matching a line to the step whose
' Id equals its Code_etape_calcul. ChargerEtapes runs that loader before recomputing the
' fresh-matter columns. ListeEtapesCalcul must already hold the steps, and the step numbered 4 is
' read without a Nothing check.
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient


Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    Public Sub ChargerProduitsCalcul()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

        Dim prodCals As List(Of ProduitCalcul)

        ' Distinct drops repeated info rows, so the list starts with at most one copy of each row
        ' for this calculation.
        Dim listeProduitCalBase As List(Of ProduitCalculInfo) _
            = (From cal In db.ProduitCalculInfo
                Where cal.Code_calcul = Me.Code_calcul _
                   And cal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                   And cal.Code_region_user = Declarations.CODE_REGION_BASE
                Select cal).Distinct.ToList()
        ' The list returned by CloneListe becomes the shared ListeProduitCalculInfo, and the loop
        ' below appends an entry for any product that has no row yet.
        Me.ListeProduitCalculInfo = FunctionsApplication.CloneListe(Of ProduitCalculInfo)(listeProduitCalBase)
        ' ListeAllProduits is rebuilt from scratch, with one new Produit filled by CopyFrom for
        ' each info row loaded above.
        Me.ListeAllProduits = New List(Of Produit)
        Dim element As Produit
        For Each prodCalculInfo As ProduitCalculInfo In Me.ListeProduitCalculInfo
            element = New Produit()
            element.CopyFrom(prodCalculInfo.ProduitX)
            Me.ListeAllProduits.Add(element)
        Next

        ' The join keeps only lines whose product also exists for the base technician and region.
        ' There is no Distinct, so a product used in three steps yields three lines.
        Dim listeProdCalBase As List(Of ProduitCalcul) = (From prodCal In db.ProduitCalcul, prod In db.Produit
                                                          Where prodCal.Code_calcul = Me.Code_calcul _
                                                            And prodCal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                            And prodCal.Code_region_user = Declarations.CODE_REGION_BASE _
                                                            And prod.Code_produit = prodCal.Code_produit _
                                                            And prod.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                            And prod.Code_region_user = Declarations.CODE_REGION_BASE
                                                          Select prodCal).ToList
        prodCals = FunctionsApplication.CloneListe(Of ProduitCalcul)(listeProdCalBase)

        Dim i As Integer
        ' For each line, this attaches an info object, records the line's step in that info,
        ' refreshes prices when needed and fills in the display name.
        For Each prodCalculX As ProduitCalcul In prodCals
            If IsNothing(prodCalculX.ProduitCalculInfoX) Then
                ' This is a linear search by product code in which the first match wins. If
                ' nothing matches, the For loop leaves i equal to Count. For example, with 3
                ' entries, i ends at 3.
                For i = 0 To (ListeProduitCalculInfo.Count - 1)
                    If ListeProduitCalculInfo(i).Code_produit = prodCalculX.Code_produit Then
                        prodCalculX.ProduitCalculInfoX = ListeProduitCalculInfo(i)
                        Exit For
                    End If
                Next

                If IsNothing(prodCalculX.ProduitCalculInfoX) Then
                    If IsNothing(prodCalculX.ProduitX) Then
                        prodCalculX.ProduitX = ProduitViewModel.GetElementByCode(prodCalculX.Code_produit, -1, -1)
                    End If
                    prodCalculX.ProduitCalculInfoX = New ProduitCalculInfo(Me.Code_calcul, prodCalculX.ProduitX, Declarations.CODE_TECHNICIEN_BASE,
                                                                            Declarations.CODE_REGION_BASE, prodCalculX.Code_etape_calcul)
                    ListeProduitCalculInfo.Add(prodCalculX.ProduitCalculInfoX)
                End If
            Else
                ' When the line already carries an info object, i is pointed at the list entry for
                ' the same product. If the list has none, the line's info is appended and used.
                i = ListeProduitCalculInfo.FindIndex(Function(p) p.Code_produit = prodCalculX.Code_produit)
                If i < 0 Then
                    ListeProduitCalculInfo.Add(prodCalculX.ProduitCalculInfoX)
                    i = ListeProduitCalculInfo.Count - 1
                End If
            End If
            ' On every path, i now indexes the info for this product. ListeEtapes collects each
            ' distinct step Id in which the product appears. For example, lines in steps 12, 15
            ' and 12 give {12, 15}.
            If IsNothing(ListeProduitCalculInfo(i).ListeEtapes) Then
                ListeProduitCalculInfo(i).ListeEtapes = New List(Of Integer)
            End If
            If Not ListeProduitCalculInfo(i).ListeEtapes.Contains(prodCalculX.Code_etape_calcul) Then
                ListeProduitCalculInfo(i).ListeEtapes.Add(prodCalculX.Code_etape_calcul)
            End If

            ' Prices are copied from the product when EffacerNutrimentsCalcul is set or when no
            ' price per kg exists yet. Here the product is looked up through ProduitRepository. If
            ' no product is found, the prices stay as they were.
            If EffacerNutrimentsCalcul Or IsNothing(prodCalculX.ProduitCalculInfoX.Prix_kg) Then
                If IsNothing(prodCalculX.ProduitX) Then
                    prodCalculX.ProduitX = ProduitRepository.GetElementByCode(prodCalculX.Code_produit)
                End If
                If Not IsNothing(prodCalculX.ProduitX) Then
                    prodCalculX.ProduitCalculInfoX.Prix_kg = prodCalculX.ProduitX.Prix_kg
                    prodCalculX.ProduitCalculInfoX.Prix_ms = prodCalculX.ProduitX.Prix_ms
                End If
            End If

            ' The name comes from the info list entry with the same product code. If several
            ' entries match, the last one wins.
            For Each prodInfo As ProduitCalculInfo In Me.ListeProduitCalculInfo
                If prodCalculX.Code_produit = prodInfo.Code_produit Then
                    prodCalculX.ProduitCalculInfoX.Nom_produit = prodInfo.Nom_produit
                End If
            Next
            ' An empty name falls back to the product's own Nom.
            If prodCalculX.ProduitCalculInfoX.Nom_produit = "" Then
                prodCalculX.ProduitCalculInfoX.Nom_produit = prodCalculX.ProduitX.Nom
            End If

        Next


        Dim etape0 As EtapeCalcul = Me.ListeEtapesCalcul.Where(Function(et As EtapeCalcul) et.Numero = 4).Select(Function(et) et).SingleOrDefault()
        Dim listeProdCal As List(Of ProduitCalcul) = (From prodCal In prodCals _
                                                      Where prodCal.Code_calcul = Me.Code_calcul _
                                                            And prodCal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                            And prodCal.Code_region_user = Declarations.CODE_REGION_BASE _
                                                            And prodCal.Code_etape_calcul = etape0.Id _
                                                      Order By prodCal.Numero_ordre Select prodCal).ToList
        Dim newProdCal2 As ProduitCalcul
        For Each prodCalcul As ProduitCalcul In listeProdCal
            newProdCal2 = New ProduitCalcul
            newProdCal2.CopyFrom(prodCalcul)
            etape0.Donnees.ListeProduitCalcul.Add(newProdCal2)

        Next


        'This .ToList is not useless in the next foreach, don't delete it.
        Dim etape1 As EtapeCalcul = Me.ListeEtapesCalcul.Where(Function(et As EtapeCalcul) et.Numero = 5).Select(Function(et) et).SingleOrDefault()
        ' Steps numbered 5, 6 and 7 follow the same pattern, and any step missing from
        ' ListeEtapesCalcul is skipped.
        If etape1 IsNot Nothing Then
            listeProdCal = (From prodCal In prodCals _
                                                          Where prodCal.Code_calcul = Me.Code_calcul _
                                                                And prodCal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                                And prodCal.Code_region_user = Declarations.CODE_REGION_BASE _
                                                                And prodCal.Code_etape_calcul = etape1.Id _
                                                          Order By prodCal.Numero_ordre Select prodCal).ToList
            Dim newProdCal As ProduitCalcul
            For Each prodCalcul As ProduitCalcul In listeProdCal
                newProdCal = New ProduitCalcul
                newProdCal.CopyFrom(prodCalcul)
                etape1.Donnees.ListeProduitCalcul.Add(newProdCal)
            Next
        End If

        Dim etape2 As EtapeCalcul = Me.ListeEtapesCalcul.Where(Function(et As EtapeCalcul) et.Numero = 6).Select(Function(et) et).SingleOrDefault()
        If etape2 IsNot Nothing Then
            listeProdCal = (From prodCal In prodCals _
                                                          Where prodCal.Code_calcul = Me.Code_calcul _
                                                                And prodCal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                                And prodCal.Code_region_user = Declarations.CODE_REGION_BASE _
                                                                And prodCal.Code_etape_calcul = etape2.Id _
                                                          Order By prodCal.Numero_ordre Select prodCal).ToList
            Dim newProdCal As ProduitCalcul
            For Each prodCalcul As ProduitCalcul In listeProdCal
                newProdCal = New ProduitCalcul
                newProdCal.CopyFrom(prodCalcul)
                etape2.Donnees.ListeProduitCalcul.Add(newProdCal)
            Next
        End If

        Dim etape3 As EtapeCalcul = Me.ListeEtapesCalcul.Where(Function(et As EtapeCalcul) et.Numero = 7).Select(Function(et) et).SingleOrDefault()
        If etape3 IsNot Nothing Then
            listeProdCal = (From prodCal In prodCals _
                                                          Where prodCal.Code_calcul = Me.Code_calcul _
                                                                And prodCal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                                And prodCal.Code_region_user = Declarations.CODE_REGION_BASE _
                                                                And prodCal.Code_etape_calcul = etape3.Id _
                                                          Order By prodCal.Numero_ordre Select prodCal).ToList
            Dim newProdCal As ProduitCalcul
            For Each prodCalcul As ProduitCalcul In listeProdCal
                newProdCal = New ProduitCalcul
                newProdCal.CopyFrom(prodCalcul)
                etape3.Donnees.ListeProduitCalcul.Add(newProdCal)
            Next
            ' Steps numbered 7 and 8 also start with empty NiveauCI lists after their lines are
            ' loaded.
            etape3.ListeNiveauCI = New List(Of NiveauCI)
            etape3.ListeNiveauCINbJours = New List(Of NiveauCIRobotCalcul)
        End If

        Dim etape5 As EtapeCalcul = Me.ListeEtapesCalcul.Where(Function(et As EtapeCalcul) et.Numero = 8).Select(Function(et) et).SingleOrDefault()
        If etape5 IsNot Nothing Then
            listeProdCal = (From prodCal In prodCals _
                                                    Where prodCal.Code_calcul = Me.Code_calcul _
                                                          And prodCal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                          And prodCal.Code_region_user = Declarations.CODE_REGION_BASE _
                                                          And prodCal.Code_etape_calcul = etape5.Id _
                                                    Order By prodCal.Numero_ordre Select prodCal).ToList
            Dim newProdCal As ProduitCalcul
            For Each prodCalcul As ProduitCalcul In listeProdCal
                newProdCal = New ProduitCalcul
                newProdCal.CopyFrom(prodCalcul)
                etape5.Donnees.ListeProduitCalcul.Add(newProdCal)
            Next
            etape5.ListeNiveauCI = New List(Of NiveauCI)
            etape5.ListeNiveauCINbJours = New List(Of NiveauCIRobotCalcul)
        End If

        ' The step numbered 8.5 fills two lists. Every one of its lines goes to
        ' ListeProduitCumulee.
        Dim etape8_5 As EtapeCalcul = Me.ListeEtapesCalcul.Where(Function(et As EtapeCalcul) et.Numero = 8.5).Select(Function(et) et).SingleOrDefault()
        If etape8_5 IsNot Nothing Then
            listeProdCal = (From prodCal In prodCals _
                                                    Where prodCal.Code_calcul = Me.Code_calcul _
                                                          And prodCal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                          And prodCal.Code_region_user = Declarations.CODE_REGION_BASE _
                                                          And prodCal.Code_etape_calcul = etape8_5.Id _
                                                    Order By prodCal.Numero_ordre Select prodCal).ToList
            Dim newProdCal As ProduitCalcul
            For Each prodCalcul As ProduitCalcul In listeProdCal
                newProdCal = New ProduitCalcul
                newProdCal.CopyFrom(prodCalcul)
                etape8_5.Donnees.ListeProduitCumulee.Add(newProdCal)
            Next
            ' Only lines whose product is absent from the step-4 list also go to
            ' ListeProduitCalcul. For example, if step 4 holds A and B and this step holds B and
            ' C, the cumulative list gets B and C, and ListeProduitCalcul gets only C.
            For Each cal In listeProdCal
                Dim trouve1 As Boolean = False
                For Each cal0 In etape0.Donnees.ListeProduitCalcul
                    If cal.Code_produit = cal0.Code_produit Then
                        trouve1 = True
                        Exit For
                    End If
                Next
                If Not trouve1 Then
                    Dim newProdCal1 As New ProduitCalcul
                    newProdCal1.CopyFrom(cal)
                    etape8_5.Donnees.ListeProduitCalcul.Add(newProdCal1)
                End If
            Next


            etape8_5.ListeNiveauCI = New List(Of NiveauCI)
            ' The rationing table is built only when this step has lines. The level list is loaded
            ' through RationnementViewModel before TableauRationnement is created and initialised.
            If listeProdCal.Count > 0 Then
                Dim rationVM As New RationnementViewModel(Me)
                rationVM.ChargerListeNiveaux()
                Me.TableauRationnement = New TableauRationnement(Me)
                Me.TableauRationnement.InitialiserRationnement(True)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Loads the steps' product lines and then refreshes their fresh-matter columns for every step.
    ''' The loader must run first, because the column pass reads the lists it fills.
    ''' </summary>
    Public Sub ChargerEtapes()

        ChargerProduitsCalcul()
        CalculerColonnesListeProduitCalcul(True)

    End Sub

    ''' <summary>Works out the fresh-matter column from the dry-matter one (ProduitCalcul.RafraichitQuantiteMSMB), of every step or of the current one.</summary>
    Private Sub CalculerColonnesListeProduitCalcul(toutesEtapes As Boolean)
        ' When toutesEtapes is False, only EtapeEnCours is processed. Steps that are Nothing or
        ' have no Donnees are skipped.
        Dim etapes = If(toutesEtapes, ListeEtapesCalcul, New List(Of EtapeCalcul) From {EtapeEnCours})
        For Each etape In etapes.Where(Function(e) Not IsNothing(e) AndAlso Not IsNothing(e.Donnees))
            ' Both the ordinary and the cumulative lists are refreshed, so the cumulative lines of
            ' the step numbered 8.5 are included.
            For Each produit In etape.Donnees.ListeProduitCalcul.Concat(etape.Donnees.ListeProduitCumulee)
                produit.RafraichitQuantiteMSMB()
            Next
        Next
    End Sub

End Class
