' Keeps the national product table in line with Evremex formulas. It flags products for the
' mineral card, renames or creates one product per formula, and copies Gescom codes and obsolete
' flags. It also fills nutrient values from formula nutrients and reads flagged products back as
' snapshots. Matching always uses the pair of Evremex base code and formula code, and a ModeEmploi
' entry counts only when it matches a formula and has a value. TransfererCodesGescom and
' ChargerListeProduits only see products whose Mineral_carte is set, which the marking, applying
' and creating methods set.
Imports System.Globalization
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Modules.DDD.Domain

Namespace Evremex.Repository
    ''' <summary>
    ''' Repository for national products that follow Evremex mineral formulas. Each method opens its
    ''' own data context. Errors are shown in a message box and not rethrown, except in
    ''' ChargerListeProduits, so callers cannot tell whether a step succeeded.
    ''' </summary>
    Public Class ProduitNationalRepository
        Implements IProduitRepository


        ''' <summary>
        ''' Only names starting with "EVREMEX " (trailing space included) that are not yet flagged
        ''' are touched, so a rerun changes nothing already marked.
        ''' </summary>
        Public Sub MarqueProduitsCommeEvremex() Implements IProduitRepository.MarqueProduitsCommeEvremex
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                Dim Produits As List(Of ProduitNational)
                Using db As New Basesandeasy
                    ' ToList loads the matching rows into db's change tracking, so the flag
                    ' changes made in the loop are saved by the single SubmitChanges below.
                    Produits = (From pd In db.ProduitNational
                               Where pd.Nom.StartsWith("EVREMEX ") And pd.Mineral_carte = False
                                    Select pd).ToList


                    ' Obsolete is cleared together with the flag, so a product marked here is also
                    ' treated as active.
                    For Each pd In Produits
                        pd.Mineral_carte = True
                        pd.Obsolete = False
                    Next
                    db.SubmitChanges()
                End Using

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub


        Public Sub AppliquerFormuleEvremex(ByVal listeModes As List(Of ModeEmploi), listeFormules As List(Of LansaTro.Evremex.Model.Formule)) Implements IProduitRepository.AppliquerFormuleEvremex
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try
                Using db As New Basesandeasy

                    ' Only the base country with code 1 goes on. Any other country returns at
                    ' once, and the Using block still disposes db.
                    If CODE_PAYS_BASE <> 1 Then
                        Return
                    End If

                    ' Every formula is crossed with every mode. If two matching modes share one
                    ' formula, the same product is updated and saved twice with the same name.
                    For Each formule In listeFormules

                        For Each cib In listeModes

                            If cib.CodeBase = formule.CodeBase And cib.CodeFormule = formule.CodeFormule AndAlso Not IsNothing(cib.Valeur) Then

                                ' There is no country filter here. If two products share the pair
                                ' in any country, SingleOrDefault throws and the outer Catch ends
                                ' the whole run. Updates saved on earlier passes stay in the
                                ' database.
                                Dim pd = (From pro In db.ProduitNational
                                          Where pro.Code_evremex_base = cib.CodeBase And pro.Code_evremex_formule = cib.CodeFormule
                                          Select pro).SingleOrDefault

                                If Not IsNothing(pd) Then
                                    pd.Mineral_carte = True
                                    pd.Obsolete = False
                                    pd.Nom = formule.Nom
                                End If

                                ' Runs for each matching mode, even when no product was found. In
                                ' that case there are no pending changes to save.
                                db.SubmitChanges()
                            End If

                        Next
                    Next

                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub

        Public Sub CreerProduitsEvremex(listeModes As List(Of ModeEmploi), listeFormules As List(Of Model.Formule)) Implements IProduitRepository.CreerProduitsEvremex
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try
                Using db As New Basesandeasy
                    For Each formule In listeFormules
                        For Each cib In listeModes

                            'ON VERIFIE LA CONCORDANCE
                            If cib.CodeBase = formule.CodeBase And cib.CodeFormule = formule.CodeFormule AndAlso Not IsNothing(cib.Valeur) Then

                                ' Deferred query, run at the next line. Only a product of the base
                                ' country with this pair blocks creation.
                                Dim pdBase = From pro In db.ProduitNational
                                             Where pro.Code_evremex_base = formule.CodeBase And pro.Code_evremex_formule = formule.CodeFormule And pro.Code_pays = CODE_PAYS_BASE

                                ' SingleOrDefault throws if two base-country products share the
                                ' pair, and the outer Catch then ends the run for every remaining
                                ' formula.
                                If IsNothing((From pro In pdBase
                                              Select pro).SingleOrDefault) Then
                                    Dim newProd As New ProduitNational
                                    With newProd
                                        .Code_produit_national = NewCode("PRODUIT_NATIONAL")
                                        .Code_pays = CODE_PAYS_BASE
                                        .Code_marque = 0
                                        ' Category 8 is also the category whose required nutrients
                                        ' TransfererNutriments adds, so products created here get
                                        ' those nutrient rows on that step.
                                        .Code_categorie = 8
                                        .Code_evremex_formule = formule.CodeFormule
                                        .Code_evremex_base = formule.CodeBase
                                        .Code_ingestibilite = 0
                                        .Obsolete = False
                                        .Nom = formule.Nom
                                        .Date_creation = Date.Now
                                        .Mineral_carte = True
                                        ' The X references are left empty, so the new row is
                                        ' linked only through the code fields set above.
                                        .CategorieX = Nothing
                                        .IngestibiliteX = Nothing
                                        .PaysX = Nothing
                                        .GammeMineralX = Nothing
                                        .MarqueX = Nothing
                                        .Statut = 1
                                        .Origine = "N"

                                    End With

                                    db.ProduitNational.InsertOnSubmit(newProd)
                                    ' Saving right after each insert means that when a second
                                    ' matching mode for the same formula comes round, the query
                                    ' above finds the new row and no duplicate is created.
                                    db.SubmitChanges()
                                End If

                            End If
                        Next
                    Next

                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub

        Public Sub TransfererCodesGescom(listeLignes As List(Of EvremexLigne)) Implements IProduitRepository.TransfererCodesGescom
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try
                Using db As New Basesandeasy

                    ' Products are loaded once, with no country filter, and all matching is then
                    ' done in memory against this list.
                    Dim produits = (From p In db.ProduitNational
                                   Where p.Mineral_carte = True And p.Code_evremex_formule.HasValue = True And p.Code_evremex_base.HasValue
                                   Select p).ToList

                    For Each ligne In listeLignes

                        ' Every loaded product with the pair is updated, across all countries.
                        ' When several lines match one product, the last line in listeLignes wins.
                        For Each pdDetail In produits
                            If pdDetail.Code_evremex_formule = ligne.Formule.CodeFormule And pdDetail.Code_evremex_base = ligne.Base.Code Then

                                ' The Gescom code comes from the linked product when there is one,
                                ' otherwise from the line itself. The obsolete flag always comes
                                ' from the formula.
                                If Not IsNothing(ligne.Produit) Then
                                    pdDetail.Code_gescom = ligne.Produit.CodeGescom
                                    pdDetail.Obsolete = ligne.Formule.Obsolete
                                Else
                                    pdDetail.Code_gescom = ligne.Code_gescom
                                    pdDetail.Obsolete = ligne.Formule.Obsolete
                                End If
                            End If
                        Next
                    Next
                    ' All Gescom and obsolete changes are saved in one call after both loops have
                    ' finished.
                    db.SubmitChanges()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End Sub


        Public Sub TransfererNutriments(listeLignes As List(Of EvremexLigne)) Implements IProduitRepository.TransfererNutriments
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try
                ' Uses EvremexDataContext rather than the Basesandeasy context used by the other
                ' methods.
                Using db As New EvremexDataContext

                    ' Conversion coefficients of regional module 1. When a nutrient has several
                    ' rows, only the first one found in the loop below is used.
                    Dim listeCorrespondance = (From nc In db.NutrimentModuleRegional
                                               Where nc.Code_module_regional = 1
                                               Select nc).ToList

                    Dim listeProduits = (From p In db.ProduitNational
                                         Where p.Code_evremex_base.HasValue And p.Code_evremex_formule.HasValue And p.Code_pays = CODE_PAYS_BASE
                                         Select p).ToList

                    ' Formula nutrient values are limited to the rows of the current application
                    ' code.
                    Dim listeNutrimentsFormules = (From n In db.EvremexFormuleNutriment
                                  Where n.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                  Select n).ToList

                    ' Nutrient rows of all products of the current country, loaded once and
                    ' filtered per product below.
                    Dim listeNutrimentsProduits = (From nt In db.NutrimentProduitNational
                                                   From pr In db.ProduitNational
                                                   Where nt.Code_pays = CODE_PAYS_BASE _
                                                    And nt.Code_produit_national = pr.Code_produit_national _
                                                    And nt.Code_pays = pr.Code_pays
                                                   Select nt).ToList


                    ' Codes of the nutrients that every category-8 product must carry.
                    Dim listeNutrimentsRequis = (From cn In db.NutrimentCategorie
                                                 Where cn.Code_categorie = 8
                                                 Select cn.Code_nutriment).ToList


                    For Each ligne In listeLignes

                        ' The search runs in memory over base-country products. Two products with
                        ' the same pair make SingleOrDefault throw and end the run. Inserts and
                        ' SQL statements already done by then stay applied.
                        Dim produit = (From p In listeProduits
                                      Where p.Code_evremex_formule = ligne.Formule.CodeFormule And p.Code_evremex_base = ligne.Formule.CodeBase
                                      Select p).SingleOrDefault

                        If Not IsNothing(produit) Then


                            Dim nutrimentsFormule = (From nfc In listeNutrimentsFormules
                                                     Where nfc.Code_evremex_formule = ligne.Formule.CodeFormule And nfc.Code_evremex_base = ligne.Formule.CodeBase
                                                     Select nfc).ToList

                            ' Rows of this product already in the database. The list grows as
                            ' missing nutrients are inserted below.
                            Dim listeNutriments = (From n In listeNutrimentsProduits
                                                   Where n.Code_produit_national = produit.Code_produit_national And n.Code_pays = CODE_PAYS_BASE
                                                   Select n).ToList

                            'POUR CHAQUE NUTRIMENT REQUIS ON VERIFIE S'IL EST PRESENT, SINON ON L'AJOUTE
                            For Each nutrimentR In listeNutrimentsRequis

                                ' Linear check of whether the required nutrient already has a row
                                ' for this product.
                                Dim present As Boolean = False
                                For Each nu In listeNutriments
                                    If nu.Code_nutriment = nutrimentR Then
                                        present = True
                                        Exit For
                                    End If
                                Next

                                ' A missing required nutrient is added with 0, or 95 for nutrient
                                ' 1. The new row is added to listeNutriments, so nutP below finds
                                ' it and the formula value is applied on this run.
                                If Not present Then
                                    Dim valNut As Single = 0
                                    If nutrimentR = 1 Then
                                        valNut = 95
                                    End If

                                    Dim nn = New NutrimentProduitNational With _
                                    {
                                            .Code_nutriment = nutrimentR,
                                            .Code_produit_national = produit.Code_produit_national,
                                            .Code_pays = produit.Code_pays,
                                            .Valeur = valNut,
                                            .Ms = False,
                                            .NutrimentX = Nothing,
                                            .PaysX = Nothing,
                                            .Statut = 1,
                                            .Gere_par = "N"}
                                    db.NutrimentProduitNational.InsertOnSubmit(nn)
                                    ' The insert is saved at once so the row exists in the table
                                    ' before the raw UPDATE below targets it. That UPDATE runs on
                                    ' another connection and would otherwise match no row.
                                    db.SubmitChanges()
                                    listeNutriments.Add(nn)
                                End If

                                ' SingleOrDefault throws if the product holds two rows for the
                                ' same nutrient, and the outer Catch then stops the run.
                                Dim nutP = (From n In listeNutriments
                                            Where n.Code_nutriment = nutrimentR And n.Code_produit_national = produit.Code_produit_national And n.Code_pays = produit.Code_pays
                                            Select n).SingleOrDefault

                                If Not IsNothing(nutP) Then

                                    ' Only the first formula row for this nutrient is used,
                                    ' because of the Exit For after the update.
                                    For Each nfc In nutrimentsFormule

                                        If nutrimentR = nfc.Code_nutriment Then
                                            If nutrimentR = nfc.Code_nutriment Then

                                                ' The coefficient stays Nothing when the module has
                                                ' no row for this nutrient. In that case the unit
                                                ' rules in the Select Case below apply.
                                                Dim coeff As Single? = Nothing


                                                For Each nnn In listeCorrespondance
                                                    If nnn.Code_nutriment = nutrimentR Then

                                                        coeff = nnn.Coeff_correspondance
                                                        Exit For

                                                    End If
                                                Next


                                                ' val ends as Nothing when the formula value is
                                                ' Nothing, and that leads to the delete branch
                                                ' below.
                                                Dim val As Single?
                                                If Not coeff.HasValue Then

                                                    ' Without a coefficient, nutrient 31 with a formula
                                                    ' value of 2.5 becomes 25, and nutrient 97 with 800
                                                    ' becomes 0.8. Other nutrients keep the formula
                                                    ' value as it is.
                                                    Select Case nutrimentR
                                                        Case 31, 33, 41, 57 'CALCIUN - CALCIUM %ms - CALORIE Mg / kg -> mm3/kg de matière brute ; POUR LE MAGNESIUM VERIFIER UNITE
                                                            val = nfc.Valeur * 10

                                                        Case 97, 101 'FER/PLOMB mg/kg en Kg/kg
                                                            val = nfc.Valeur / 1000

                                                        Case Else
                                                            val = nfc.Valeur

                                                    End Select
                                                Else
                                                    ' With a coefficient, a formula value of 50 and a
                                                    ' coefficient of 1.2 give 60.
                                                    val = nfc.Valeur * coeff
                                                End If


                                                'SI LA VALEUR EST DIFFERENTE OU QUE LE PRODUIT BASE N'A PAS UNE VALEUR DE NUTRIMENT ON PEUT METTRE A JOUR VALEUR
                                                If Not IsEquals(nutP.Valeur, val) Then
                                                    ' A failing statement only shows its message, and
                                                    ' the loop goes on with the next nutrient.
                                                    Try
                                                        'ON PEUT METTRE A JOUR SANS RISQUE DE DELETE;ON SUIT LA FORMULE EVREMEX
                                                        If IsNothing(val) Then
                                                            ' The delete and the update go through
                                                            ' myBaseConnector, outside db. They are not part of
                                                            ' db's SubmitChanges, and the nutP entity held by db
                                                            ' keeps its old value.
                                                            myBaseConnector.LanceRequete("delete from nutriment_produit_national where code_produit_national = " & produit.Code_produit_national & " and code_pays = " & CODE_PAYS_BASE & " and code_nutriment = " & nutrimentR)
                                                        Else
                                                            ' InvariantCulture always writes the decimal
                                                            ' separator as a dot, so 0.8 is sent as 0.8 whatever
                                                            ' the user's locale is.
                                                            myBaseConnector.LanceRequete("UPDATE nutriment_produit_national set valeur = " & val.Value.ToString(CultureInfo.InvariantCulture) & " where code_produit_national = " & produit.Code_produit_national & " and code_pays = " & CODE_PAYS_BASE & " and code_nutriment = " & nutrimentR)
                                                        End If
                                                    Catch ex As Exception
                                                        MsgBox(ex.Message)
                                                    End Try
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                    ' Saves whatever db still tracks. Inserted nutrient rows were already saved
                    ' one by one above.
                    db.SubmitChanges()

                End Using

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' National products carry no recipe of their own, so only the call is logged.
        ''' </summary>
        Public Sub SauvegarderProduit(mineralEvremex As Model.MineralEvremex) Implements IProduitRepository.SauvegarderProduit
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        End Sub

        Friend Function ChargerListeProduits() As List(Of Model.ProduitSnapshot) Implements IProduitRepository.ChargerListeProduits
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            ' On error the method returns Nothing rather than an empty list, so callers need to
            ' handle both.
            Try
                Dim listeProduits = New List(Of ProduitNational)
                Using db As New Basesandeasy
                    ' The list is loaded inside the Using block. The conversion below runs after
                    ' db is disposed and reads only scalar fields of the loaded rows.
                    listeProduits = (From p In db.ProduitNational
                                           Where p.Mineral_carte = True And p.Code_pays = CODE_PAYS_BASE _
                                            And p.Code_evremex_base.HasValue And p.Code_evremex_formule.HasValue
                                           Select p).ToList
                End Using

                Return DbContextToModel(listeProduits)

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Both Evremex codes must be set. .Value on a null code throws.
        ''' </summary>
        Private Function DbContextToModel(dbContext As ProduitNational) As Model.ProduitSnapshot

            ' A Nothing row gives a Nothing snapshot.
            If Not IsNothing(dbContext) Then
                ' Rows coming from ChargerListeProduits always have both Evremex codes set,
                ' because its query requires them.
                Dim produit = New ProduitSnapshot With {
                    .CodeProduit = dbContext.Code_produit_national,
                    .Nom = dbContext.Nom,
                    .CodeGescom = dbContext.Code_gescom,
                    .CodeBase = dbContext.Code_evremex_base.Value,
                    .CodeFormule = dbContext.Code_evremex_formule.Value
            }

                Return produit
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Maps each row through the single-row overload, so order and count are kept. An empty
        ''' list gives an empty list, and a Nothing list gives Nothing.
        ''' </summary>
        Private Function DbContextToModel(dbcontext As List(Of ProduitNational)) As List(Of ProduitSnapshot)

            If Not IsNothing(dbcontext) Then

                Dim result As New List(Of ProduitSnapshot)

                For Each pdBase As ProduitNational In dbcontext
                    ' A Nothing element in the input adds a Nothing snapshot at the same position.
                    result.Add(DbContextToModel(pdBase))
                Next

                Return result
            Else
                Return Nothing
            End If
        End Function
    End Class
End Namespace
