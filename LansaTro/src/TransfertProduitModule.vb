' Copies a product from one storage level of Location (ELEVEUR, REGIONAL, NATIONAL, MONDIAL) to
' another, together with its nutrient rows and, for some level pairs, its price types and
' compositions. TransfertProduit does this through the db LINQ to SQL context, copying same-named
' properties by reflection. TransfertProduitMAJ builds SQL text run through myBaseConnector and
' returns a message describing what it created or updated. Both look for the destination product
' by name, update it if found or create it otherwise, and then rewrite the dependent rows under
' the resulting destination code. For composed products both first call themselves on each
' component, so the components already exist at the destination when composition rows are mapped
' by name. Both scope rows with the shared globals CODE_REGION_BASE, CODE_PAYS_BASE and
' CODE_TECHNICIEN_BASE.
Imports System.Data.Common
Imports System.Reflection

''' <summary>
''' Has only Shared methods and no fields. Every call works on the global db context,
''' myBaseConnector and the CODE_* globals, so both methods read and write state that the rest of
''' the program shares.
''' </summary>
Public Class TransfertProduitModule
    ''' <summary>
    ''' produit is late-bound, and source decides which key property is read from it, so its runtime
    ''' type must match source (for example a Produit for ELEVEUR, a ProduitRegional for REGIONAL).
    ''' A caller can pass the three lists preloaded. When a list is omitted, the whole table for
    ''' that level is loaded into memory and filtered in memory. Recursive calls for components
    ''' never pass the lists, so each component reloads them. Errors are logged and not rethrown.
    ''' </summary>
    Public Shared Sub TransfertProduit(produit As Object, regionSource As Region, source As Location, destination As Location, _
                                       Optional listeDestinationProduits As IList = Nothing, Optional listeSourceNutriments As IList = Nothing, Optional listeSourceTypesPrix As IList = Nothing)
        'source indique si le produit est un produit technicien, un produit client ou national
        'destination indique si le produit doit être transféré vers le logiciel éleveur ou client

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        'Charge les listes de produits de destination
        'Met en place des filtres
        If IsNothing(listeDestinationProduits) Then
            ' The list covers every product of the destination level. The name match further down
            ' filters it in memory by owner keys. For ELEVEUR, the repository call uses the flag
            ' arguments exactly as given.
            Select Case destination
                Case Location.ELEVEUR
                    listeDestinationProduits = ProduitRepository.GetListeElements(True, True, False, False)
                Case Location.REGIONAL
                    listeDestinationProduits = ProduitRegionalRepository.GetListeAllProduitsRegionaux
                Case Location.NATIONAL
                    listeDestinationProduits = db.ProduitNational.ToList
                Case Location.MONDIAL
                    listeDestinationProduits = db.ProduitMondial.ToList
            End Select
        End If

        ' Loads every nutrient row of the source level. The rows belonging to this product are
        ' picked out later by product code and owner keys.
        If IsNothing(listeSourceNutriments) Then
            Select Case source
                Case Location.ELEVEUR
                    listeSourceNutriments = NutrimentProduitRepository.GetListeElements
                Case Location.REGIONAL
                    listeSourceNutriments = db.NutrimentProduitRegional.ToList
                Case Location.NATIONAL
                    listeSourceNutriments = db.NutrimentProduitNational.ToList
                Case Location.MONDIAL
                    listeSourceNutriments = db.NutrimentProduitMondial.ToList
            End Select
        End If

        ' Any exception from here stops the rest of the transfer and only reaches the log at the
        ' end. Rows already written by an earlier SubmitChanges stay in the database.
        Try
            Dim nomProduit As String
            Dim code, codeDestination, codeRegionOrig As Integer
            ' With no region given, the base region is used. The later steps read
            ' regionSource.Code_region, so it must not stay Nothing.
            If IsNothing(regionSource) Then regionSource = RegionModel.GetElementByCode(CODE_REGION_BASE)
            ' codeRegionOrig is used only to filter the source nutrients of a REGIONAL product.
            ' For that source it is replaced just below by the product's own Code_region, so a
            ' product from another region brings its own nutrient rows.
            codeRegionOrig = regionSource.Code_region

            'Détermine le code du produit usine ou client
            Select Case source
                ' code holds the source key and is used for every source-side filter below:
                ' component lookup, nutrients, price types and compositions.
                Case Location.ELEVEUR
                    code = produit.Code_produit
                Case Location.REGIONAL
                    code = produit.Code_produit_regional
                    codeRegionOrig = produit.Code_region
                Case Location.NATIONAL
                    code = produit.Code_produit_national
                Case Location.MONDIAL
                    code = produit.Code_produit_mondial
            End Select

            ' Components, price types and compositions are handled for exactly three pairs:
            ' ELEVEUR to REGIONAL, REGIONAL to ELEVEUR and REGIONAL to REGIONAL. Every other pair
            ' transfers only the product row and its nutrients.
            If (source = Location.ELEVEUR And destination = Location.REGIONAL) Or (source = Location.REGIONAL And (destination = Location.ELEVEUR Or destination = Location.REGIONAL)) Then
                'Si le produit est composé
                'on récupère les produits composants pour effectuer l'analyse du transfert pour chacun d'eux
                If produit.Compose Then
                    Select Case source
                        Case Location.ELEVEUR
                            ' Components are found through the composition rows of the base
                            ' technician and base region. The ProduitComposantX reference supplies
                            ' the component Produit objects handed to the recursive call.
                            Dim listeProduitCompose As List(Of Produit) = (From comp In db.CompositionProduit Where comp.Code_produit_compose = code _
                                                       And comp.Code_user = CODE_TECHNICIEN_BASE And comp.Code_region_user = CODE_REGION_BASE Select comp.ProduitComposantX).ToList
                            For Each prodCompose As Produit In listeProduitCompose
                                TransfertProduit(prodCompose, regionSource, source, destination)
                            Next
                        Case Location.REGIONAL
                            ' Regional compositions are filtered by CODE_REGION_BASE, not by
                            ' regionSource, so this step only sees components recorded for the
                            ' base region.
                            Dim listeProduitRegionalCompose As List(Of ProduitRegional) = (From comp In db.CompositionProduitRegional Where comp.Code_produit_regional_compose = code _
                                                                                           And comp.Code_region = CODE_REGION_BASE Select comp.ProduitComposantX).ToList
                            For Each prodCompose As ProduitRegional In listeProduitRegionalCompose
                                TransfertProduit(prodCompose, regionSource, source, destination)
                            Next
                    End Select
                End If
            End If


            Dim produitDest As Object = Nothing
            ' The destination product is matched by name only, so renaming a product at either
            ' level creates a new destination product instead of updating the old one.
            nomProduit = produit.Nom

            'Recherche si le produit de destination existe déjà
            Select Case destination
                Case Location.ELEVEUR
                    ' SingleOrDefault returns Nothing when no product matches. It throws when two
                    ' or more match, and that exception ends the whole transfer through the outer
                    ' Catch. For example, two ELEVEUR products both named "Orge" for the base
                    ' technician and region stop the transfer here.
                    produitDest = listeDestinationProduits.Cast(Of Object).Where(Function(prod) prod.Nom = nomProduit And prod.Code_user = _
                        CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault
                Case Location.REGIONAL
                    produitDest = listeDestinationProduits.Cast(Of Object).Where(Function(prod) prod.Nom = nomProduit And prod.Code_region = _
                        CODE_REGION_BASE).SingleOrDefault
                Case Location.NATIONAL
                    produitDest = listeDestinationProduits.Cast(Of Object).Where(Function(prod) prod.Nom = nomProduit And prod.Code_pays = _
                        CODE_PAYS_BASE).SingleOrDefault
                Case Location.MONDIAL
                    ' MONDIAL products are matched on the name alone because that level has no
                    ' owner key.
                    produitDest = listeDestinationProduits.Cast(Of Object).Where(Function(prod) prod.Nom = nomProduit).SingleOrDefault
            End Select

            'Crée ou met à jour le produit de destination
            If Not IsNothing(produitDest) Then
                'Mise à jour d'un produit existant
                Select Case destination
                    ' The destination key is captured before the reflection copy because the copy
                    ' can overwrite it. In a REGIONAL to REGIONAL transfer where the source has
                    ' code 42 and the existing destination has code 17, the copy sets
                    ' Code_produit_regional to 42, and the value kept here puts 17 back
                    ' afterwards.
                    Case Location.ELEVEUR
                        codeDestination = produitDest.Code_produit
                    Case Location.REGIONAL
                        codeDestination = produitDest.Code_produit_regional
                    Case Location.NATIONAL
                        codeDestination = produitDest.Code_produit_national
                    Case Location.MONDIAL
                        codeDestination = produitDest.Code_produit_mondial
                End Select
                ' Every writable property of the destination type receives the value of the source
                ' property with the same name, including key and owner columns. A property that
                ' cannot be read or assigned, for example because the types differ between levels,
                ' is skipped silently by the empty Catch.
                For Each propertyInfo In produitDest.GetType.GetProperties
                    Try
                        If propertyInfo.CanWrite Then
                            Dim propertyInfoOrig As PropertyInfo = produit.GetType.GetProperty(propertyInfo.Name)
                            If Not IsNothing(propertyInfoOrig) Then
                                propertyInfo.SetValue(produitDest, propertyInfoOrig.GetValue(produit, Nothing), Nothing)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' Restores the destination ownership and key that the reflection copy may have
                ' overwritten with source values. This is why these assignments must come after
                ' the copy loop.
                Select Case destination
                    Case Location.ELEVEUR
                        produitDest.Code_user = CODE_TECHNICIEN_BASE
                        produitDest.Code_technicien = CODE_TECHNICIEN_BASE
                        produitDest.Code_region = CODE_REGION_BASE
                        produitDest.Code_region_user = CODE_REGION_BASE
                        produitDest.Code_eleveur = 0
                        produitDest.Code_produit = codeDestination
                        ' Origine is "R" for a REGIONAL source, "N" for a NATIONAL source, and "T"
                        ' for any other source, including ELEVEUR and MONDIAL.
                        Select Case source
                            Case Location.REGIONAL
                                produitDest.Origine = "R"
                            Case Location.NATIONAL
                                produitDest.Origine = "N"
                            Case Else
                                produitDest.Origine = "T"
                        End Select
                    Case Location.REGIONAL
                        produitDest.Code_region = CODE_REGION_BASE
                        ' Both the Code_region column and the RegionX reference point to the base
                        ' region, so the two agree when the context submits.
                        produitDest.RegionX = RegionModel.GetElementByCode(CODE_REGION_BASE)
                        produitDest.Code_produit_regional = codeDestination
                    Case Location.NATIONAL
                        produitDest.Code_pays = CODE_PAYS_BASE
                        produitDest.Code_produit_national = codeDestination
                    Case Location.MONDIAL
                End Select
                ' Updated products get statut 2, while new products and every dependent row get 1.
                ' TransfertProduitMAJ follows the same convention.
                produitDest.Date_modif = Date.Now
                produitDest.statut = 2

                ' The dependent rows of the existing destination are cleared before being rebuilt
                ' from the source, so an update replaces nutrients and compositions instead of
                ' merging them. NATIONAL and MONDIAL destinations only have nutrients cleared.
                Select Case destination
                    Case Location.ELEVEUR
                        'On efface les nutriments
                        'Les compositions et les prix sont gérés de toutes manières dans la fonction d'intégration des produits composants
                        'et du transfert des prix
                        NutrimentProduitRepository.DeleteElement(codeDestination, -1, -1)
                        db.TypePrixProduit.DeleteAllOnSubmit((From prod In db.TypePrixProduit Where prod.Code_produit =
                                                              codeDestination And prod.Code_user = CODE_TECHNICIEN_BASE _
                                                              And prod.Code_region_user = CODE_REGION_BASE Select prod))
                        db.CompositionProduit.DeleteAllOnSubmit((From prod In db.CompositionProduit Where _
                                                              prod.Code_produit_compose = codeDestination And prod.Code_user = CODE_TECHNICIEN_BASE _
                                                              And prod.Code_region_user = CODE_REGION_BASE Select prod))

                    Case Location.REGIONAL
                        'On efface les nutriments
                        db.NutrimentProduitRegional.DeleteAllOnSubmit((From prod In db.NutrimentProduitRegional Where _
                                                              prod.Code_produit_regional = codeDestination And prod.Code_region = CODE_REGION_BASE Select prod))
                        db.CompositionProduitRegional.DeleteAllOnSubmit((From prod In db.CompositionProduitRegional Where _
                                                              prod.Code_produit_regional_compose = codeDestination And prod.Code_region = CODE_REGION_BASE Select prod))

                    Case Location.NATIONAL
                        ' The same value as the key captured before the copy, read again from the
                        ' now restamped object.
                        codeDestination = produitDest.Code_produit_national
                        db.NutrimentProduitNational.DeleteAllOnSubmit((From prod In db.NutrimentProduitNational Where _
                                                              prod.Code_produit_national = codeDestination And prod.Code_pays = CODE_PAYS_BASE Select prod))
                    Case Location.MONDIAL
                        codeDestination = produitDest.Code_produit_mondial
                        db.NutrimentProduitMondial.DeleteAllOnSubmit((From prod In db.NutrimentProduitMondial Where _
                                                              prod.Code_produit_mondial = codeDestination Select prod))
                End Select

                ' One SubmitChanges writes the product update and all queued deletions before any
                ' new dependent row is queued.
                db.SubmitChanges()
            Else
                'Création d'un nouveau produit
                'On effectue une copie
                Dim produitCree As Object = Nothing
                Select Case destination
                    Case Location.ELEVEUR
                        ' These initializer values are only defaults. The reflection copy below
                        ' overwrites each one for which the source has a same-named readable
                        ' property.
                        produitCree = New Produit With {.Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, _
                                                         .Prix_kg = 0, .Compose = False, .Myriade = False}
                    Case Location.REGIONAL
                        produitCree = New ProduitRegional With {.Code_region = CODE_REGION_BASE}
                    Case Location.NATIONAL
                        produitCree = New ProduitNational With {.Code_pays = CODE_PAYS_BASE}
                    Case Location.MONDIAL
                        produitCree = New ProduitMondial
                End Select

                ' Same reflection copy as in the update branch. Failed assignments are ignored,
                ' and the object keeps whatever the initializer gave it.
                For Each propertyInfo In produitCree.GetType.GetProperties
                    If propertyInfo.CanWrite Then
                        Try
                            Dim propertyInfoOrig As PropertyInfo = produit.GetType.GetProperty(propertyInfo.Name)
                            If Not IsNothing(propertyInfoOrig) Then
                                propertyInfo.SetValue(produitCree, propertyInfoOrig.GetValue(produit, Nothing), Nothing)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
                ' Ownership is stamped after the copy, for the same reason as in the update
                ' branch. No key is set here because SetCodeProduit provides it below.
                Select Case destination
                    Case Location.ELEVEUR
                        produitCree.Code_user = CODE_TECHNICIEN_BASE
                        produitCree.Code_technicien = CODE_TECHNICIEN_BASE
                        produitCree.Code_region = CODE_REGION_BASE
                        produitCree.Code_region_user = CODE_REGION_BASE
                        produitCree.Code_eleveur = 0
                        Select Case source
                            Case Location.REGIONAL
                                produitCree.Origine = "R"
                            Case Location.NATIONAL
                                produitCree.Origine = "N"
                            Case Else
                                produitCree.Origine = "T"
                        End Select
                    Case Location.REGIONAL
                        produitCree.Code_region = CODE_REGION_BASE
                        produitCree.RegionX = RegionModel.GetElementByCode(CODE_REGION_BASE)
                    Case Location.NATIONAL
                        produitCree.Code_pays = CODE_PAYS_BASE
                    Case Location.MONDIAL
                End Select
                produitCree.Date_creation = Date.Now
                produitCree.Statut = 1
                ' SetCodeProduit is called late-bound, so each of the four product types must
                ' expose it. codeDestination is read only after this call, so the key it assigns
                ' is the one used for nutrients, price types and compositions.
                produitCree.SetCodeProduit()

                'Sauvegarde du nouveau produit
                Select Case destination
                    Case Location.ELEVEUR
                        codeDestination = produitCree.Code_produit
                        db.Produit.InsertOnSubmit(produitCree)
                    Case Location.REGIONAL
                        codeDestination = produitCree.Code_produit_regional
                        db.ProduitRegional.InsertOnSubmit(produitCree)
                    Case Location.NATIONAL
                        codeDestination = produitCree.Code_produit_national
                        db.ProduitNational.InsertOnSubmit(produitCree)
                    Case Location.MONDIAL
                        codeDestination = produitCree.Code_produit_mondial
                        db.ProduitMondial.InsertOnSubmit(produitCree)
                End Select
                ' Inserting the product right away means it is in the database before any
                ' nutrient, price type or composition refers to its code.
                db.SubmitChanges()
            End If

            'Supprime les composants nutritionnels
            'ou ajoute si n'existent pas

            Dim listeNutrimentsProduitsDestination As Object = Nothing
            Dim nutrimProDest As Object
            Dim nutrimProduit As Object

            ' Source nutrients are chosen by the product key and owner keys of the source level. A
            ' REGIONAL source uses codeRegionOrig, which is the product's own region. Lists passed
            ' in by the caller are filtered the same way.
            Select Case source
                Case Location.ELEVEUR
                    listeNutrimentsProduitsDestination = listeSourceNutriments.Cast(Of Object).Where(Function(liste) liste.Code_produit = _
                                                                code And liste.Code_user = CODE_TECHNICIEN_BASE And liste.Code_region_user = CODE_REGION_BASE).Select(Function(liste) liste).ToList
                Case Location.REGIONAL
                    listeNutrimentsProduitsDestination = listeSourceNutriments.Cast(Of Object).Where(Function(liste) liste.Code_produit_regional = _
                                                code And liste.Code_region = codeRegionOrig).Select(Function(liste) liste).ToList
                Case Location.NATIONAL
                    listeNutrimentsProduitsDestination = listeSourceNutriments.Cast(Of Object).Where(Function(liste) liste.Code_produit_national = _
                                                                code And liste.Code_pays = CODE_PAYS_BASE).Select(Function(liste) liste).ToList
                Case Location.MONDIAL
                    listeNutrimentsProduitsDestination = listeSourceNutriments.Cast(Of Object).Where(Function(liste) liste.Code_produit_mondial = _
                                                                code).Select(Function(liste) liste).ToList
            End Select

            If Not IsNothing(listeNutrimentsProduitsDestination) Then
                ' Each source nutrient becomes a new destination row. Existing destination
                ' nutrients were already deleted in the update branch, so no duplicate check is
                ' needed.
                For Each nutrimProduit In listeNutrimentsProduitsDestination

                    'Création d'un nouveau nutriment
                    'On effectue une copie
                    nutrimProDest = Nothing
                    Select Case destination
                        Case Location.ELEVEUR
                            nutrimProDest = New NutrimentProduit With {.Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE}
                        Case Location.REGIONAL
                            nutrimProDest = New NutrimentProduitRegional With {.RegionX = RegionModel.GetElementByCode(CODE_REGION_BASE), _
                                                                               .Code_region = CODE_REGION_BASE}
                        Case Location.NATIONAL
                            nutrimProDest = New NutrimentProduitNational With {.Code_pays = CODE_PAYS_BASE}
                        Case Location.MONDIAL
                            nutrimProDest = New NutrimentProduitMondial
                    End Select

                    If Not IsNothing(nutrimProDest) Then
                        ' Same-named property copy as for products, except that assignment
                        ' failures are logged here and the loop goes on.
                        For Each propertyInfo In nutrimProDest.GetType.GetProperties
                            If propertyInfo.CanWrite Then
                                Try
                                    Dim propertyInfoOrig As PropertyInfo = nutrimProduit.GetType.GetProperty(propertyInfo.Name)
                                    If Not IsNothing(propertyInfoOrig) Then
                                        propertyInfo.SetValue(nutrimProDest, propertyInfoOrig.GetValue(nutrimProduit, Nothing), Nothing)
                                    End If
                                Catch ex As Exception
                                    Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                                End Try
                            End If
                        Next
                        ' After the copy, the row is pointed at the destination product. For
                        ' example, a regional nutrient of product 42 copied into NutrimentProduit
                        ' gets Code_produit set to codeDestination, overwriting any same-named
                        ' value the copy brought in.
                        nutrimProDest.statut = 1
                        Select Case destination
                            Case Location.ELEVEUR
                                nutrimProDest.Code_produit = codeDestination
                                db.NutrimentProduit.InsertOnSubmit(nutrimProDest)
                            Case Location.REGIONAL
                                nutrimProDest.Code_produit_regional = codeDestination
                                nutrimProDest.Code_region = CODE_REGION_BASE
                                nutrimProDest.RegionX = RegionModel.GetElementByCode(CODE_REGION_BASE)
                                db.NutrimentProduitRegional.InsertOnSubmit(nutrimProDest)
                            Case Location.NATIONAL
                                nutrimProDest.Code_produit_national = codeDestination
                                db.NutrimentProduitNational.InsertOnSubmit(nutrimProDest)
                            Case Location.MONDIAL
                                nutrimProDest.Code_produit_mondial = codeDestination
                                db.NutrimentProduitMondial.InsertOnSubmit(nutrimProDest)
                        End Select
                    End If
                Next
            End If

            ' Writes all queued nutrient inserts in one call. It also runs when the product had no
            ' nutrients.
            db.SubmitChanges()
            If (source = Location.ELEVEUR And destination = Location.REGIONAL) Or (source = Location.REGIONAL And (destination = Location.ELEVEUR Or destination = Location.REGIONAL)) Then

                'Transfert les types de prix
                If IsNothing(listeSourceTypesPrix) Then
                    ' Only ELEVEUR and REGIONAL sources have a price type table. This is enough
                    ' because the enclosing condition allows only those two sources.
                    Select Case source
                        Case Location.ELEVEUR
                            listeSourceTypesPrix = db.TypePrixProduit.ToList
                        Case Location.REGIONAL
                            listeSourceTypesPrix = db.TypePrixProduitRegional.ToList
                    End Select
                End If

                Dim listeTransfertTypesPrix As Object = Nothing
                Dim typePrixProDest As Object
                Dim typePrixPro As Object

                Select Case source
                    Case Location.ELEVEUR
                        ' Keeps only the price types of this product under the source owner keys.
                        ' The regional filter uses CODE_REGION_BASE.
                        listeTransfertTypesPrix = listeSourceTypesPrix.Cast(Of Object).Where(Function(liste) liste.Code_produit = _
                                                                    code And liste.Code_user = CODE_TECHNICIEN_BASE And liste.Code_region_user = CODE_REGION_BASE).Select(Function(liste) liste).ToList

                    Case Location.REGIONAL
                        listeTransfertTypesPrix = listeSourceTypesPrix.Cast(Of Object).Where(Function(liste) liste.Code_produit_regional = _
                                                                    code And liste.Code_region = CODE_REGION_BASE).Select(Function(liste) liste).ToList
                End Select

                If Not IsNothing(listeTransfertTypesPrix) Then
                    If listeTransfertTypesPrix.Count > 0 Then
                        For Each typePrixPro In listeTransfertTypesPrix

                            'Création d'un nouveau type de prix
                            'On effectue une copie
                            typePrixProDest = Nothing
                            ' Only ELEVEUR and REGIONAL destinations have price type entities,
                            ' which matches the three pairs allowed above.
                            Select Case destination
                                Case Location.ELEVEUR
                                    typePrixProDest = New TypePrixProduit With {.Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE}
                                Case Location.REGIONAL
                                    typePrixProDest = New TypePrixProduitRegional With {.Code_region = CODE_REGION_BASE}
                            End Select

                            If Not IsNothing(typePrixProDest) Then
                                For Each propertyInfo In typePrixProDest.GetType.GetProperties
                                    If propertyInfo.CanWrite Then
                                        Try
                                            Dim propertyInfoOrig As PropertyInfo = typePrixPro.GetType.GetProperty(propertyInfo.Name)
                                            If Not IsNothing(propertyInfoOrig) Then
                                                propertyInfo.SetValue(typePrixProDest, propertyInfoOrig.GetValue(typePrixPro, Nothing), Nothing)
                                            End If
                                        Catch ex As Exception
                                            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                                        End Try
                                    End If
                                Next
                            End If
                            ' The key is set after the copy so that it overrides any source key
                            ' carried over by a same-named property.
                            Select Case destination
                                Case Location.ELEVEUR
                                    typePrixProDest.Code_produit = codeDestination
                                Case Location.REGIONAL
                                    typePrixProDest.Code_produit_regional = codeDestination

                            End Select
                            typePrixProDest.Statut = 1
                            Select Case destination
                                Case Location.ELEVEUR
                                    db.TypePrixProduit.InsertOnSubmit(typePrixProDest)
                                Case Location.REGIONAL
                                    ' For a regional destination, the key and region are set again
                                    ' and the row is pointed at the base region before being
                                    ' queued.
                                    typePrixProDest.Code_produit_regional = codeDestination
                                    typePrixProDest.Code_region = CODE_REGION_BASE
                                    db.TypePrixProduitRegional.InsertOnSubmit(typePrixProDest)
                            End Select
                        Next
                        ' Submitted only when at least one price type was queued.
                        db.SubmitChanges()
                    End If
                End If
            End If

            If (source = Location.ELEVEUR And destination = Location.REGIONAL) Or (source = Location.REGIONAL And (destination = Location.ELEVEUR Or destination = Location.REGIONAL)) Then

                'Transfert les compositions de produit
                If produit.Compose Then
                    ' ELEVEUR to REGIONAL: each component code is turned into a regional code by
                    ' passing it through RenvoieNom with the source table and then RenvoieCode
                    ' with the destination table. The Taux value is copied unchanged.
                    If source = Location.ELEVEUR Then

                        'Transfert les compositions
                        Dim listeCompositionProduit As List(Of CompositionProduit) = (From comp In db.CompositionProduit Where comp.Code_produit_compose = code _
                                                                        And comp.Code_user = CODE_TECHNICIEN_BASE And comp.Code_region_user = CODE_REGION_BASE Select comp).ToList
                        Dim compositionNew As CompositionProduitRegional
                        Dim code_produit_regional_composant As Integer
                        For Each composition As CompositionProduit In listeCompositionProduit
                            compositionNew = New CompositionProduitRegional
                            'Récupération du code du produit client correspondant au produit technique
                            code_produit_regional_composant = RenvoieCode(RenvoieNom(composition.Code_produit_composant, "PRODUIT", "", "", "", False, True, False, ""), "PRODUIT_REGIONAL", "", "", False, True)
                            compositionNew.Code_produit_regional_composant = code_produit_regional_composant
                            ' The composed side of the new row is the destination product itself.
                            compositionNew.Code_produit_regional_compose = codeDestination
                            compositionNew.Code_region = CODE_REGION_BASE
                            compositionNew.Taux = composition.Taux
                            compositionNew.Statut = 1
                            db.CompositionProduitRegional.InsertOnSubmit(compositionNew)
                        Next
                        db.SubmitChanges()
                    Else
                        If destination = Location.ELEVEUR Then
                            'Lors du transfert d'un produit client du logiciel éleveur vers les bases client et national
                            'on ne supprime pas les transferts pour lesquels le produit éleveur est composé
                            'Car on récupère les produits composants utilisables dans le logiciel éleveur

                            'Transfert les compositions
                            Dim listeCompositionProduitRegional As List(Of CompositionProduitRegional) = (From comp In db.CompositionProduitRegional Where comp.Code_produit_regional_compose = code _
                                                                            And comp.Code_region = CODE_REGION_BASE Select comp).ToList
                            Dim compositionNew As CompositionProduit
                            Dim code_produit_composant As Integer
                            For Each composition As CompositionProduitRegional In listeCompositionProduitRegional
                                compositionNew = New CompositionProduit
                                'Récupération du code du produit client correspondant au produit technique
                                code_produit_composant = RenvoieCode(RenvoieNom(composition.Code_produit_regional_composant, "PRODUIT_REGIONAL", "", "", "", False, True, False, ""), "PRODUIT", "", "", False, True)
                                compositionNew.Code_produit_composant = code_produit_composant
                                compositionNew.Code_produit_compose = codeDestination
                                compositionNew.Code_user = CODE_TECHNICIEN_BASE
                                compositionNew.Code_region_user = CODE_REGION_BASE
                                compositionNew.Taux = composition.Taux
                                compositionNew.Statut = 1
                                db.CompositionProduit.InsertOnSubmit(compositionNew)
                            Next
                            db.SubmitChanges()
                        Else
                            'Transfert les compositions
                            Dim listeCompositionProduitRegional As List(Of CompositionProduitRegional) = (From comp In db.CompositionProduitRegional Where comp.Code_produit_regional_compose = code _
                                                                            And comp.Code_region = regionSource.Code_region Select comp).ToList
                            Dim compositionNew As CompositionProduitRegional
                            Dim code_produit_regional_composant As Integer
                            For Each composition As CompositionProduitRegional In listeCompositionProduitRegional
                                compositionNew = New CompositionProduitRegional
                                'Récupération du code du produit client correspondant au produit technique
                                code_produit_regional_composant = RenvoieCode(RenvoieNom(composition.Code_produit_regional_composant, "PRODUIT_REGIONAL", "", "", "", False, True, False, ""), "PRODUIT_REGIONAL", "", "", False, True)
                                compositionNew.Code_produit_regional_composant = code_produit_regional_composant
                                compositionNew.Code_produit_regional_compose = codeDestination
                                compositionNew.Code_region = CODE_REGION_BASE
                                compositionNew.Taux = composition.Taux
                                compositionNew.Statut = 1
                                db.CompositionProduitRegional.InsertOnSubmit(compositionNew)
                            Next
                            db.SubmitChanges()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Failures are only logged, so the caller cannot tell a completed transfer from one
            ' that stopped partway.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a translated message describing the creation or update and any nutrient values that
    ''' changed. It returns "" when an exception occurs, and also when an ELEVEUR product that came
    ''' from a regional transfer blocks a NATIONAL update. produitDestination skips the name lookup.
    ''' listeNutrimentsDestination replaces the source nutrients. majAutomatique marks the row as
    ''' not manually transferred and leaves Obsolete alone. produitFetiche keeps the existing
    ''' destination nutrients. majPrix decides whether an existing price is overwritten.
    ''' </summary>
    Public Shared Function TransfertProduitMAJ(produit As Object, regionSource As Region, source As Location, destination As Location, _
                                               Optional produitDestination As Object = Nothing, _
                                               Optional listeNutrimentsDestination As List(Of Nutriment) = Nothing, Optional majAutomatique As Boolean = False, _
                                               Optional produitFetiche As Boolean = False, _
                                               Optional majPrix As Boolean = True) As String
        'source indique si le produit est un produit technicien, client ou national
        'destination indique si le produit doit être transféré vers le logiciel éleveur ou client
        'produitDestination si renseigné spécifie le produit à mettre à jour dans la base de destination
        'produitFetiche : indique que les nutriments sont conservés sur le produit compagnon

        Dim sReturn As String

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try

            Dim sql As String
            Dim listeNutrimentsProduitsDestination As IList = Nothing
            Dim listeEnregistrement As List(Of DbDataRecord) = Nothing
            Dim sMessage As String
            Dim code, codeRegionDestination As Integer
            ' codeDestination is a Long because it can come from a database column read through
            ' listeEnregistrement.
            Dim codeDestination As Long

            'Code région ajouté  01/04/2019
            If IsNothing(regionSource) Then regionSource = RegionModel.GetElementByCode(CODE_REGION_BASE)
            ' codeUsinetechnicien is used as code_user in every PRODUIT, NUTRIMENT_PRODUIT,
            ' TYPE_PRIX_PRODUIT and COMPOSITION_PRODUIT statement below. It takes the
            ' destination's Code_user only when a destination product is given and the destination
            ' is ELEVEUR.
            Dim codeUsinetechnicien As Integer = CODE_TECHNICIEN_BASE
            'code région inutilement redéfini
            If Not IsNothing(produitDestination) And destination = Location.ELEVEUR Then codeUsinetechnicien = produitDestination.Code_user
            ' Despite its name, codeRegionDestination starts as the source region. For a REGIONAL
            ' source it becomes the product's own region just below. It then scopes the PRODUIT
            ' rows and the regional rows of non-regional sources.
            codeRegionDestination = regionSource.Code_region

            'Détermine le code du produit usine ou client
            Select Case source
                Case Location.ELEVEUR
                    code = produit.Code_produit
                Case Location.REGIONAL
                    code = produit.Code_produit_regional
                    codeRegionDestination = produit.Code_region
                Case Location.NATIONAL
                    code = produit.Code_produit_national
                Case Location.MONDIAL
                    code = produit.Code_produit_mondial
            End Select

            ' Components are transferred first with majAutomatique True, so they are marked as
            ' automatic. Their returned messages are discarded. Compositions are read in
            ' codeRegionDestination, the region derived above.
            If (source = Location.ELEVEUR And destination = Location.REGIONAL) Or (source = Location.REGIONAL And (destination = Location.ELEVEUR Or destination = Location.REGIONAL)) Then

                'Si le produit est composé
                'on récupère les produits composants pour effectuer l'analyse du transfert pour chacun d'eux
                If produit.Compose Then
                    Select Case source
                        Case Location.ELEVEUR
                            Dim listeProduitCompose As List(Of Produit) = (From comp In db.CompositionProduit Where comp.Code_produit_compose = code _
                                                       And comp.Code_user = CODE_TECHNICIEN_BASE And comp.Code_region_user = codeRegionDestination Select comp.ProduitComposantX).ToList
                            For Each prodCompose As Produit In listeProduitCompose
                                TransfertProduitMAJ(prodCompose, regionSource, source, destination, Nothing, Nothing, True, produitFetiche, majPrix)
                            Next
                        Case Location.REGIONAL
                            Dim listeProduitRegionalCompose As List(Of ProduitRegional) = (From comp In db.CompositionProduitRegional Where comp.Code_produit_regional_compose = code _
                                                                                           And comp.Code_region = codeRegionDestination Select comp.ProduitComposantX).ToList
                            For Each prodCompose As ProduitRegional In listeProduitRegionalCompose
                                TransfertProduitMAJ(prodCompose, regionSource, source, destination, Nothing, Nothing, True, produitFetiche, majPrix)
                            Next
                    End Select
                End If
            End If

            'Si le produit est déclaré inexistant
            Dim produitInexistant As Boolean = False
            ' The name lookup runs only when no destination product is given. A given
            ' produitDestination is always treated as existing.
            If IsNothing(produitDestination) Then
                'Récupère la liste des produits de destination
                Select Case destination
                    Case Location.REGIONAL
                        If source = Location.REGIONAL Then
                            ' A regional lookup uses the base region for a REGIONAL source and
                            ' codeRegionDestination otherwise. Single quotes in the name are
                            ' doubled, so a name like L'orge is sent as L''orge.
                            sql = "Select Code_produit_regional as Code_produit, Prix_kg from PRODUIT_REGIONAL where Nom = '" & Replace(produit.Nom, "'", "''") & "' and Code_region = " & CODE_REGION_BASE
                        Else
                            sql = "Select Code_produit_regional as Code_produit, Prix_kg from PRODUIT_REGIONAL where Nom = '" & Replace(produit.Nom, "'", "''") & "' and Code_region = " & codeRegionDestination
                        End If
                    Case Location.NATIONAL
                        sql = "Select Code_produit_national as Code_produit, Prix_kg from PRODUIT_NATIONAL where Nom = '" & _
                            Replace(produit.Nom, "'", "''") & "' and Code_pays = " & CODE_PAYS_BASE
                    Case Location.MONDIAL
                        sql = "Select Code_produit_mondial as Code_produit from PRODUIT_MONDIAL where Nom = '" & _
                            Replace(produit.Nom, "'", "''") & "'"
                    Case Else
                        ' For ELEVEUR the query also reads Origine, Regional and Prix_kg, which
                        ' the update branch checks later. Every lookup aliases its key as
                        ' Code_produit so the code can be read the same way from any level.
                        sql = "Select Code_produit, Origine, Regional, Prix_kg from PRODUIT where Nom = '" & Replace(produit.Nom, "'", "''") & _
                                "' and code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & codeRegionDestination
                End Select
                listeEnregistrement = myBaseConnector.GetAllLignes(sql)
                ' No rows, or no list at all, means the product is created.
                If IsNothing(listeEnregistrement) OrElse listeEnregistrement.Count = 0 Then
                    produitInexistant = True
                End If
            End If

            Dim dateCreation As Date
            Dim codeRegionDeCreation As Integer
            Dim prixkg As Nullable(Of Single)

            If produitInexistant Then

                'Création du produit
                'Vérifie si le produit est un produit fétiche
                sMessage = Traduire("Produit", False, False, "") & " " & produit.Nom & " " & Traduire("créé depuis produit", False, False, "") & " "

                Select Case source
                    Case Location.REGIONAL
                        sMessage &= Traduire("client", False, False, "")
                    Case Location.NATIONAL
                        sMessage &= Traduire("national", False, False, "")
                End Select
                sMessage &= " : " & produit.Nom

                ' Both branches give the current date, so the creation date never comes from the
                ' source product.
                If Not IsNothing(produit.Date_creation) Then
                    dateCreation = Date.Now
                Else
                    dateCreation = Date.Now
                End If
                ' Each level gets a new key from NewCode for its own table. Each branch opens an
                ' INSERT whose remaining values are appended below, in the order of its column
                ' list.
                Select Case destination
                    Case Location.MONDIAL
                        codeDestination = NewCode("PRODUIT_MONDIAL")
                        sql = "insert into PRODUIT_MONDIAL(Code_produit_mondial,Nom,Date_creation,Date_modif,"
                        sql &= "Code_ingestibilite,Code_categorie,Cultivable,Code_marque,Code_gamme,Code_gamme_mineral,Statut,Obsolete) values (" & codeDestination
                        ' MONDIAL rows start with key, name and creation date. The later
                        ' conditions leave out the price, Conseil_incorporation and Surtaxe values
                        ' for this destination.
                        sql &= ",'" & Replace(produit.Nom, "'", "''") & "','" & Format(dateCreation, "yyyy/MM/dd") & "',"

                    Case Location.NATIONAL
                        codeDestination = NewCode("PRODUIT_NATIONAL")
                        sql = "insert into PRODUIT_NATIONAL(Code_produit_national,Code_pays,Nom,Date_creation,Date_modif,Prix_kg,Prix_ms,"
                        sql &= "Code_ingestibilite,Code_categorie,Conseil_incorporation,Surtaxe,Cultivable,Code_marque,Code_gamme,Code_gamme_mineral,Origine,Code_produit_orig, Code_entite_orig,Statut,Obsolete) values ("
                        sql &= codeDestination & "," & CODE_PAYS_BASE & ",'" & Replace(produit.Nom, "'", "''") & "','" & Format(dateCreation, "yyyy/MM/dd") & "',"
                    Case Location.REGIONAL
                        codeDestination = NewCode("PRODUIT_REGIONAL")
                        sql = "insert into PRODUIT_REGIONAL(Code_produit_regional,Code_region,Nom,Date_creation,Date_modif,Prix_kg,Prix_ms,"
                        sql &= "Code_ingestibilite,Code_categorie,Conseil_incorporation,Compose,Myriade,Surtaxe,Cultivable,Code_marque,Code_gamme,Code_gamme_mineral,Origine,Code_produit_orig, Code_entite_orig,Statut,Obsolete) values ("
                        ' A regional product created from a REGIONAL source goes into the base
                        ' region. From any other source it goes into codeRegionDestination.
                        If source = Location.REGIONAL Then
                            codeRegionDeCreation = CODE_REGION_BASE
                        Else
                            codeRegionDeCreation = codeRegionDestination
                        End If
                        sql &= codeDestination & "," & codeRegionDeCreation & ",'" & Replace(produit.Nom, "'", "''") & "','" & Format(dateCreation, "yyyy/MM/dd") & "',"
                    Case Else
                        codeDestination = NewCode("PRODUIT")
                        ' PRODUIT is the only destination whose column list has code_user,
                        ' code_region_user, Code_eleveur, Code_technicien, Regional, Ingestibilite
                        ' and Transfert_manuel. The extra values below are appended only when
                        ' destination is ELEVEUR. Code_eleveur is always 0.
                        sql = "insert into PRODUIT(Code_produit,code_user,code_region_user,Code_eleveur,Code_technicien,Nom,Date_creation,Regional,Date_modif,Prix_kg,Prix_ms,"
                        sql &= "Code_ingestibilite,Ingestibilite,Code_categorie,Conseil_incorporation,Compose,Myriade,Surtaxe,Cultivable,Code_marque,Code_gamme,Code_gamme_mineral,Origine,Code_produit_orig, Code_entite_orig,Transfert_manuel,Statut,Obsolete) values ("
                        sql &= codeDestination & "," & codeUsinetechnicien & "," & codeRegionDestination & ",0," & codeUsinetechnicien & ",'" & Replace(produit.Nom, "'", "''")
                        ' PRODUIT gets its creation date as yyyyMMdd, while the other levels use
                        ' yyyy/MM/dd.
                        sql &= "','" & Format(dateCreation, "yyyyMMdd") & "',"
                        ' The Regional column is 1 only when the product comes from a REGIONAL
                        ' source. This flag is read back in the price rule of later updates.
                        If source = Location.REGIONAL Then
                            sql &= "1,"
                        Else
                            sql &= "0,"
                        End If
                End Select
                ' Date_modif is Null when the source has none. Otherwise it is today's date, not
                ' the source's own value.
                If produit.Date_modif & "" = "" Then
                    sql &= "Null"
                Else
                    sql &= "'" & Format(Date.Now, "yyyy/MM/dd") & "'"
                End If
                If source = Location.MONDIAL Then
                    sql &= ",0,0"
                Else
                    If Not destination = Location.MONDIAL Then
                        ' A missing price writes Null for Prix_kg and 0 for Prix_ms. Otherwise
                        ' Prix_ms is 1 or 0 from the source flag.
                        If IsNothing(produit.Prix_kg) Then
                            sql &= ",Null,0"
                        Else
                            ' Price text is built with the current culture, so a decimal comma is
                            ' replaced for SQL. For example, 12,5 becomes 12.5.
                            sql &= "," & Replace(produit.Prix_kg.ToString(), ",", ".")
                            If produit.Prix_ms Then
                                sql &= ",1"
                            Else
                                sql &= ",0"
                            End If
                        End If
                    End If
                End If
                If IsNothing(produit.Code_ingestibilite) Then
                    sql &= ",Null"
                Else
                    sql &= "," & produit.Code_ingestibilite
                End If
                ' This extra 0 fills the Ingestibilite column that follows Code_ingestibilite in
                ' the PRODUIT column list.
                If destination = Location.ELEVEUR Then
                    'ajouté le 16062014 : mise à 0 (cf moodle)
                    sql &= ",0"
                End If
                If IsNothing(produit.code_categorie) Then
                    sql &= ",Null"
                Else
                    sql &= "," & produit.code_categorie
                End If
                ' Conseil_incorporation is written only when neither side is MONDIAL, and the
                ' source text has its quotes doubled.
                If Not source = Location.MONDIAL Then
                    If Not destination = Location.MONDIAL Then
                        sql &= ",'" & Replace(produit.CONSEIL_INCORPORATION, "'", "''") & "'"
                    End If
                Else
                    sql &= ",Null"
                End If
                ' Only REGIONAL and ELEVEUR destinations have Compose and Myriade columns. From
                ' NATIONAL or MONDIAL sources both are written as 0.
                Select Case source
                    Case Location.ELEVEUR, Location.REGIONAL
                        If destination = Location.REGIONAL Or destination = Location.ELEVEUR Then
                            If produit.Compose Then
                                sql &= ",1"
                            Else
                                sql &= ",0"
                            End If
                            If produit.Myriade Then
                                sql &= ",1"
                            Else
                                sql &= ",0"
                            End If
                        End If
                    Case Location.NATIONAL, Location.MONDIAL
                        If destination = Location.REGIONAL Or destination = Location.ELEVEUR Then
                            sql &= ",0,0"
                        End If
                    Case Else
                End Select
                ' Appending "" to Nothing gives an empty string, and Val of that returns 0. So a
                ' missing Surtaxe is stored as 0.
                If Not source = Location.MONDIAL Then
                    If Not destination = Location.MONDIAL Then
                        sql &= "," & Val(produit.Surtaxe & "")
                    End If
                Else
                    sql &= ",0"
                End If
                If produit.Cultivable Then
                    sql &= ",1"
                Else
                    sql &= ",0"
                End If
                ' A missing brand or range is stored as 0, and a missing mineral range as null.
                If IsNothing(produit.Code_marque) Then
                    sql &= ",0"
                Else
                    sql &= "," & produit.Code_marque
                End If
                If IsNothing(produit.Code_gamme) Then
                    sql &= ",0"
                Else
                    sql &= "," & produit.Code_gamme
                End If
                If IsNothing(produit.Code_gamme_mineral) Then
                    sql &= ",null"
                Else
                    sql &= "," & produit.Code_gamme_mineral
                End If
                ' The source is recorded as Origine plus the original key and entity. A REGIONAL
                ' product sent to ELEVEUR keeps its regional code and region. ELEVEUR sources and
                ' REGIONAL to REGIONAL transfers store Null for both.
                Select Case source
                    Case Location.ELEVEUR
                        sql &= ",'R',Null,Null"
                    Case Location.REGIONAL
                        If destination = Location.REGIONAL Then
                            sql &= ",'R',Null,Null"
                        Else
                            sql &= ",'R'," & produit.Code_produit_regional & "," & produit.Code_region
                        End If
                    Case Location.NATIONAL
                        If Not destination = Location.MONDIAL Then
                            sql &= ",'N'," & produit.Code_produit_national & "," & produit.Code_pays
                        End If
                    Case Location.MONDIAL
                        sql &= ",'M'," & produit.Code_produit_mondial & ",Null"
                End Select
                ' Transfert_manuel is 0 when the call is automatic, for example the recursive
                ' component calls, and 1 otherwise.
                If destination = Location.ELEVEUR Then
                    If majAutomatique Then
                        sql &= ",0"
                    Else
                        sql &= ",1"
                    End If
                End If
                ' Every new product is inserted with Statut 1 and Obsolete 0.
                sql &= ",1,0)"
                myBaseConnector.LanceRequete(sql)

            Else

                'Récupère les données du produit de destination pour comparaison
                If destination = Location.ELEVEUR Then
                    ' An existing ELEVEUR product whose Origine is 'R' is never overwritten by a
                    ' NATIONAL transfer found by name. The method returns "" and changes nothing.
                    If IsNothing(produitDestination) Then
                        If source = Location.NATIONAL And (Not IsDBNull(listeEnregistrement(0).Item("Origine")) AndAlso listeEnregistrement(0).Item("Origine") = "R") Then
                            Return ""
                        End If
                    End If
                End If
                ' The message names the given destination product if there is one, and the source
                ' product otherwise.
                If Not IsNothing(produitDestination) Then
                    sMessage = Traduire("Produit", False, False, "") & " " & produitDestination.Nom & " " & Traduire("récupéré depuis produit", False, False, "") & " "
                Else
                    sMessage = Traduire("Produit", False, False, "") & " " & produit.Nom & " " & Traduire("récupéré depuis produit", False, False, "") & " "
                End If
                Select Case source
                    Case Location.REGIONAL
                        sMessage &= Traduire("client", False, False, "")
                    Case Location.NATIONAL
                        sMessage &= Traduire("national", False, False, "")
                End Select
                sMessage &= " : " & produit.Nom

                If IsNothing(produitDestination) Then
                    ' When several rows share the name, the first one returned is the one updated.
                    codeDestination = listeEnregistrement(0)("Code_produit")
                Else
                    Select Case destination
                        Case Location.ELEVEUR
                            codeDestination = produitDestination.Code_produit
                        Case Location.REGIONAL
                            codeDestination = produitDestination.Code_produit_regional
                        Case Location.NATIONAL
                            codeDestination = produitDestination.Code_produit_national
                        Case Location.MONDIAL
                            codeDestination = produitDestination.Code_produit_mondial
                    End Select
                End If

                ' Opens the UPDATE for the destination table. The SET list always starts with
                ' Date_modif set to today.
                Select Case destination
                    Case Location.MONDIAL
                        sql = "update PRODUIT_MONDIAL"
                    Case Location.NATIONAL
                        sql = "update PRODUIT_NATIONAL"
                    Case Location.REGIONAL
                        sql = "update PRODUIT_REGIONAL"
                    Case Else
                        sql = "update PRODUIT"
                End Select
                sql &= " Set Date_modif = '" & Format(Date.Now, "yyyy/MM/dd") & "'"

                ' Prices are handled only when neither side is MONDIAL, since MONDIAL products
                ' have no price columns.
                If Not source = Location.MONDIAL And Not destination = Location.MONDIAL Then
                    prixkg = 0
                    ' When majPrix is False, the existing destination price is read, from the
                    ' lookup row or from produitDestination, to decide whether an overwrite is
                    ' still needed. A missing or unreadable price counts as 0.
                    If majPrix = False Then
                        'Vérifie si maj impérative
                        Try
                            If IsNothing(produitDestination) Then
                                Try
                                    If IsDBNull(listeEnregistrement(0).Item("Prix_kg")) Then
                                        prixkg = 0
                                    Else
                                        prixkg = Val(listeEnregistrement(0).Item("Prix_kg"))
                                    End If
                                Catch ex As Exception
                                    prixkg = 0
                                End Try
                            Else
                                prixkg = Val(produitDestination.Prix_kg)
                            End If
                            ' NATIONAL to REGIONAL: an existing regional price is kept unless it
                            ' is 0. For example, a stored 0 with a national price of 8.4 forces
                            ' majPrix to True, so 8.4 is written.
                            If source = Location.NATIONAL And destination = Location.REGIONAL Then
                                'En transfert nat-client, on ne changera pas le prix si déjà renseigné dans la base client
                                If Val(prixkg) = 0 Then
                                    'Prix produit national = 0 => prix produit client ne peut être maj
                                    'on le force à la mise à jour
                                    majPrix = True

                                End If
                            Else
                                ' A NATIONAL or REGIONAL source going to ELEVEUR uses the Regional
                                ' flag of the destination product to choose the rule.
                                If (source = Location.NATIONAL Or source = Location.REGIONAL) And destination = Location.ELEVEUR Then
                                    'En transfert nat - eleveur ou client - éleveur on ne changera pas le prix si déjà renseigné dans la base éleveur
                                    Dim bProduitFetiche As Boolean = False
                                    'Nouveau test le 25/02/2014
                                    If IsNothing(produitDestination) Then
                                        ' The flag comes from the lookup row or from
                                        ' produitDestination. Any non-zero value counts as set.
                                        bProduitFetiche = Not (Val(listeEnregistrement(0).Item("Regional")) = 0)
                                    Else
                                        bProduitFetiche = Not (Val(produitDestination.Regional) = 0)
                                    End If
                                    ' With the flag set, the source price replaces the destination
                                    ' price whenever the source price is above 0, even if the
                                    ' destination already has a price. Without the flag, only a
                                    ' destination price of 0 is replaced.
                                    If bProduitFetiche Then
                                        'Transfert produit obligatoirement en produit miroir 0
                                        If Val(produit.Prix_kg) > 0 Then
                                            majPrix = True
                                        End If
                                        'si prix_kg vide à l'origine car produit compose
                                    Else
                                        If Val(prixkg) = 0 Then
                                            'idem
                                            majPrix = True
                                        End If
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            ' An error during this check is logged, and majPrix keeps whatever
                            ' value it had when the error occurred.
                            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                        End Try
                    End If
                    ' When majPrix stays False, the SET list leaves Prix_kg and Prix_ms untouched.
                    If majPrix Then
                        'Remplace le prix par le prix du produit produit actuel
                        If IsNothing(produit.Prix_ms) Then
                            sql &= ",Prix_ms = 0"
                        Else
                            If produit.Prix_ms Then
                                sql &= ",Prix_ms = 1"
                            Else
                                sql &= ",Prix_ms = 0"
                            End If
                        End If
                        ' A source without a price clears the destination price to Null, with the
                        ' decimal comma replaced as in the insert.
                        If IsNothing(produit.Prix_kg) Then
                            sql &= ",Prix_kg = Null"
                        Else
                            sql = sql & ",Prix_kg = " & Replace(produit.Prix_kg.ToString(), ",", ".")
                        End If
                    Else
                        'Conserve le prix kg du produit de destination seul si aucune des deux bases n'est mondial
                    End If
                End If
                ' Ingestibility, brand, range, mineral range and category are always overwritten
                ' from the source, with the same Nothing defaults as the insert.
                sql = sql & ",Code_ingestibilite = "
                If IsNothing(produit.Code_ingestibilite) Then
                    sql = sql & "Null"
                Else
                    sql = sql & produit.Code_ingestibilite
                End If
                sql = sql & ",Code_marque = "
                If IsNothing(produit.Code_marque) Then
                    sql = sql & "0"
                Else
                    sql = sql & produit.Code_marque
                End If
                sql = sql & ",Code_gamme = "
                If IsNothing(produit.Code_gamme) Then
                    sql = sql & "0"
                Else
                    sql = sql & produit.Code_gamme
                End If
                sql = sql & ",Code_gamme_mineral = "
                If IsNothing(produit.Code_gamme_mineral) Then
                    sql = sql & "null"
                Else
                    sql = sql & produit.Code_gamme_mineral
                End If
                sql = sql & ", Code_categorie = "
                If IsNothing(produit.code_categorie) Then
                    sql = sql & "Null"
                Else
                    sql = sql & produit.code_categorie
                End If
                If Not destination = Location.MONDIAL And Not source = Location.MONDIAL Then
                    sql &= ",Conseil_incorporation = '" & Replace(produit.CONSEIL_INCORPORATION & "", "'", "''") & "'"
                End If
                ' Compose and Myriade are updated only from a REGIONAL source, even though ELEVEUR
                ' sources also have them.
                If source = Location.REGIONAL And (destination = Location.REGIONAL Or destination = Location.ELEVEUR) Then
                    If produit.Compose Then
                        sql = sql & ",Compose = 1"
                    Else
                        sql = sql & ",Compose = 0"
                    End If
                    If produit.Myriade Then
                        sql = sql & ",Myriade = 1"
                    Else
                        sql = sql & ",Myriade = 0"
                    End If
                End If
                If Not destination = Location.MONDIAL And Not source = Location.MONDIAL Then
                    sql &= ",Surtaxe = " & Val(produit.Surtaxe & "")
                End If
                If produit.Cultivable Then
                    sql &= ",Cultivable = 1"
                Else
                    sql &= ",Cultivable = 0"
                End If
                ' A manual transfer makes the product visible again. An automatic one leaves
                ' Obsolete as it is.
                If Not majAutomatique Then
                    'Met le produit en visible
                    sql = sql & ",Obsolete = 0"
                End If
                ' Origine and the original key and entity follow the same rules as the insert
                ' branch.
                Select Case source
                    Case Location.ELEVEUR
                        sql = sql & ",Origine='R',Code_produit_orig = Null,Code_entite_orig = Null"
                    Case Location.REGIONAL
                        If destination = Location.REGIONAL Then
                            sql = sql & ",Origine='R',Code_produit_orig = Null,Code_entite_orig = Null"
                        Else
                            sql = sql & ",Origine='R',Code_produit_orig = " & produit.Code_produit_regional & ",Code_entite_orig = " & produit.Code_region
                        End If
                    Case Location.NATIONAL
                        If Not destination = Location.MONDIAL Then
                            sql = sql & ",Origine='N',Code_produit_orig = " & produit.Code_produit_national & ",Code_entite_orig = " & produit.Code_pays
                        End If
                    Case Location.MONDIAL
                        sql = sql & ",Origine='M',Code_produit_orig = " & produit.Code_produit_mondial & ",Code_entite_orig = Null"
                End Select
                If destination = Location.ELEVEUR Then
                    sql = sql & ",Transfert_manuel = "
                    If majAutomatique Then
                        sql = sql & "0"
                    Else
                        sql = sql & "1"
                    End If
                End If
                sql = sql & ",Statut = 2"
                ' The WHERE clause uses the same level and owner scoping as the name lookup, so it
                ' targets the row that was found. Only the key and owner columns are used, not the
                ' name.
                Select Case destination
                    Case Location.MONDIAL
                        sql = sql & " where Code_produit_mondial = " & codeDestination
                    Case Location.NATIONAL
                        sql = sql & " where Code_produit_national = " & codeDestination & " and Code_pays = " & CODE_PAYS_BASE
                    Case Location.REGIONAL
                        If source = Location.REGIONAL Then
                            sql = sql & " where Code_produit_regional = " & codeDestination & " and Code_region = " & CODE_REGION_BASE
                        Else
                            sql = sql & " where Code_produit_regional = " & codeDestination & " and Code_region = " & codeRegionDestination
                        End If
                    Case Else
                        sql = sql & " where Code_produit = " & codeDestination & " and code_user = " & codeUsinetechnicien & " and code_region_user = " & codeRegionDestination
                End Select
                myBaseConnector.LanceRequete(sql)


                'suppression des nutriments de la cible si pas fétiche
                If produitFetiche = False Then
                    'Supprime les composants nutritionnels
                    'ou ajoute si n'existent pas
                    Select Case destination
                        Case Location.MONDIAL
                            sql = "Delete from NUTRIMENT_PRODUIT_MONDIAL where Code_produit_mondial = " & codeDestination
                            myBaseConnector.LanceRequete(sql)
                        Case Location.NATIONAL
                            sql = "Delete from NUTRIMENT_PRODUIT_NATIONAL where Code_produit_national = " & codeDestination & " and Code_pays = " & CODE_PAYS_BASE
                            ' Without an explicit list, rows whose Gere_par is 'N' survive the
                            ' delete. The existence checks in the nutrient step then keep them
                            ' from being duplicated.
                            If IsNothing(listeNutrimentsDestination) Then
                                'Ne pas supprimer les enregistrements en mode manuel
                                sql = sql & " and Gere_par <> 'N'"
                            End If
                            myBaseConnector.LanceRequete(sql)
                        Case Location.REGIONAL
                            ' This snapshot of the current regional nutrients is taken before the
                            ' delete. The change report compares the new values with it.
                            listeNutrimentsProduitsDestination = (From src In db.NutrimentProduitRegional Where src.Code_produit_regional = _
                                                                  codeDestination And src.Code_region = CODE_REGION_BASE Select src).ToList

                            If source = Location.REGIONAL Then
                                sql = "Delete from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & codeDestination & " and Code_region = " & CODE_REGION_BASE
                            Else
                                sql = "Delete from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & codeDestination & " and Code_region = " & codeRegionDestination
                            End If
                            If IsNothing(listeNutrimentsDestination) Then
                                'Ne pas supprimer les enregistrements en mode manuel
                                sql = sql & " and Gere_par <> 'R'"
                            End If
                            myBaseConnector.LanceRequete(sql)
                            ' Regional compositions are deleted here so the composition step at
                            ' the end can rebuild them.
                            If source = Location.REGIONAL Then
                                sql = "Delete from COMPOSITION_PRODUIT_REGIONAL where Code_produit_regional_compose = " & codeDestination & " and Code_region = " & CODE_REGION_BASE
                            Else
                                sql = "Delete from COMPOSITION_PRODUIT_REGIONAL where Code_produit_regional_compose = " & codeDestination & " and Code_region = " & codeRegionDestination
                            End If
                            myBaseConnector.LanceRequete(sql)
                        Case Else
                            'Sauvegarde des nutriments usine à transférer vers les cibles client
                            listeNutrimentsProduitsDestination = NutrimentProduitRepository.GetListeElementsProduit(CInt(codeDestination), codeUsinetechnicien, CODE_REGION_BASE)

                            sql = "Delete from NUTRIMENT_PRODUIT where Code_produit = " & codeDestination & " and code_user = " & codeUsinetechnicien & " and code_region_user = " & _
                                codeRegionDestination
                            If IsNothing(listeNutrimentsDestination) Then
                                'Ne pas supprimer les enregistrements en mode manuel
                                sql = sql & " and Gere_par <> 'T'"
                            End If
                            myBaseConnector.LanceRequete(sql)

                            'Vérifie si des types de prix existent
                            'si oui on les supprime
                            sql = "Delete from TYPE_PRIX_PRODUIT where Code_produit = " & codeDestination & " and code_user = " & codeUsinetechnicien & " and code_region_user = " & _
                                codeRegionDestination
                            myBaseConnector.LanceRequete(sql)

                            'Suppression des compositions de produits
                            sql = "Delete from COMPOSITION_PRODUIT where Code_produit_compose = " & codeDestination & " and code_user = " & codeUsinetechnicien & " and code_region_user = " & _
                                codeRegionDestination
                            myBaseConnector.LanceRequete(sql)

                    End Select
                End If

            End If

            'Transfert les nutriments

            If IsNothing(listeNutrimentsDestination) Then
                ' The source nutrient query per level. A REGIONAL source is read in regionSource's
                ' region. An ELEVEUR source is read with the technician and codeRegionDestination.
                Select Case source
                    Case Location.MONDIAL
                        sql = "Select * from NUTRIMENT_PRODUIT_MONDIAL where Code_produit_mondial = " & code
                    Case Location.NATIONAL
                        sql = "Select * from NUTRIMENT_PRODUIT_NATIONAL where Code_produit_national = " & code & " and Code_pays = " & CODE_PAYS_BASE
                    Case Location.REGIONAL
                        sql = "Select * from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & code & " and Code_region = " & regionSource.Code_region
                    Case Location.ELEVEUR
                        sql = "Select * from NUTRIMENT_PRODUIT where Code_produit = " & code & " and code_user = " & codeUsinetechnicien & " and code_region_user = " & _
                            codeRegionDestination
                End Select

                ' nutrimentExistant becomes True when the destination still has nutrient rows,
                ' either kept by the Gere_par filter or because produitFetiche skipped the delete.
                ' Only then is a per-nutrient check needed.
                Dim nutrimentExistant As Boolean = False
                Dim sqlCheck As String = ""
                Select Case destination
                    Case Location.NATIONAL
                        sqlCheck = "Select * from NUTRIMENT_PRODUIT_NATIONAL where Code_produit_national = " & codeDestination & " and Code_pays = " & CODE_PAYS_BASE
                    Case Location.REGIONAL
                        If source = Location.REGIONAL Then
                            sqlCheck = "Select * from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & codeDestination & " and Code_region = " & CODE_REGION_BASE
                        Else
                            sqlCheck = "Select * from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & codeDestination & " and Code_region = " & regionSource.Code_region
                        End If
                    Case Location.ELEVEUR
                        sqlCheck = "Select * from NUTRIMENT_PRODUIT where Code_produit = " & codeDestination & " and code_user = " & codeUsinetechnicien & " and code_region_user = " & _
                            codeRegionDestination
                End Select
                If Not sqlCheck = "" Then
                    If myBaseConnector.IsLigneExists(sqlCheck) Then
                        nutrimentExistant = True
                    End If
                End If

                Dim compteur As Integer = 0
                For Each enreg In myBaseConnector.GetAllLignes(sql)
                    Dim reporterNutriment As Boolean = True

                    ' Looks up the same Code_nutriment on the destination. A nutrient that is
                    ' already present is not inserted again, so kept rows win over source values.
                    If nutrimentExistant Then
                        sqlCheck = ""
                        Select Case destination
                            Case Location.NATIONAL
                                sqlCheck = "Select * from NUTRIMENT_PRODUIT_NATIONAL where Code_produit_national = " & codeDestination & " and Code_pays = " & CODE_PAYS_BASE
                            Case Location.REGIONAL
                                If source = Location.REGIONAL Then
                                    sqlCheck = "Select * from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & codeDestination & " and Code_region = " & CODE_REGION_BASE
                                Else
                                    sqlCheck = "Select * from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & codeDestination & " and Code_region = " & regionSource.Code_region
                                End If
                            Case Location.ELEVEUR
                                sqlCheck = "Select * from NUTRIMENT_PRODUIT where Code_produit = " & codeDestination & " and code_user = " & codeUsinetechnicien & " and code_region_user = " & _
                                    codeRegionDestination
                        End Select
                        If Not sqlCheck = "" Then
                            sqlCheck = sqlCheck & " and Code_nutriment = " & enreg.Item("Code_nutriment")
                        End If
                        If Not sqlCheck = "" Then
                            If myBaseConnector.IsLigneExists(sqlCheck) Then
                                reporterNutriment = False
                            End If
                        End If
                    End If

                    If reporterNutriment Then
                        Select Case destination
                            Case Location.MONDIAL
                                ' The INSERT text is built per level. NUTRIMENT_PRODUIT_MONDIAL is
                                ' the only table without a Gere_par column.
                                sql = "Insert into NUTRIMENT_PRODUIT_MONDIAL(Code_nutriment,Code_produit_mondial,MS,Valeur,Valeur_precedente,Statut)  values (" & enreg.Item("Code_nutriment") & _
                                    " , " & codeDestination & " , "
                            Case Location.NATIONAL
                                sql = "Insert into NUTRIMENT_PRODUIT_NATIONAL(Code_nutriment,Code_produit_national,Code_pays,MS,Valeur,Valeur_precedente,Gere_par,Statut)  values (" & enreg.Item("Code_nutriment") & _
                                    " , " & codeDestination & " , " & CODE_PAYS_BASE & " , "
                            Case Location.REGIONAL
                                If source = Location.REGIONAL Then
                                    sql = "Insert into NUTRIMENT_PRODUIT_REGIONAL(Code_nutriment,Code_produit_regional,Code_region,MS,Valeur,Valeur_precedente,Gere_par,Statut)  values (" & enreg.Item("Code_nutriment") & _
                                        " , " & codeDestination & " , " & CODE_REGION_BASE & " , "
                                Else
                                    sql = "Insert into NUTRIMENT_PRODUIT_REGIONAL(Code_nutriment,Code_produit_regional,Code_region,MS,Valeur,Valeur_precedente,Gere_par,Statut)  values (" & enreg.Item("Code_nutriment") & _
                                        " , " & codeDestination & " , " & codeRegionDestination & " , "
                                End If
                            Case Else
                                sql = "Insert into NUTRIMENT_PRODUIT(Code_nutriment,Code_produit,code_user,code_region_user,MS,Valeur,Valeur_precedente,Gere_par,Statut) values (" & enreg.Item("Code_nutriment") & _
                                    " , " & codeDestination & " , " & codeUsinetechnicien & "," & codeRegionDestination & " , "
                        End Select
                        ' The ms column is read as a Boolean and stored as 1 or 0.
                        If enreg.Item("ms") Then
                            sql = sql & "1"
                        Else
                            sql = sql & "0"
                        End If
                        ' Val turns the stored value into a number, and the decimal comma is
                        ' replaced. For example, 3,25 becomes 3.25.
                        sql = sql & " , " & Replace(Val(enreg.Item("Valeur")).ToString(), ",", ".")
                        If IsDBNull(enreg.Item("Valeur_precedente")) Then
                            sql = sql & ",Null,"
                        Else
                            sql = sql & " , " & Replace(Val(enreg.Item("Valeur_precedente")), ",", ".") & ","
                        End If
                        ' Gere_par records the source level: 'M' for MONDIAL, 'N' for NATIONAL,
                        ' and 'R' for REGIONAL and ELEVEUR. NATIONAL to MONDIAL writes only the
                        ' Statut value.
                        Select Case source
                            Case Location.MONDIAL
                                sql = sql & "'M',1)"
                            Case Location.NATIONAL
                                If destination = Location.MONDIAL Then
                                    sql = sql & "1)"
                                Else
                                    sql = sql & "'N',1)"
                                End If
                            Case Location.REGIONAL
                                sql = sql & "'R',1)"
                            Case Location.ELEVEUR
                                sql = sql & "'R',1)"
                        End Select
                        ' Only updates of an existing product add nutrient lines to the message. A
                        ' new product gets just its creation line.
                        If Not produitInexistant Then
                            Dim codeNutriment As Integer = enreg.item("Code_nutriment")
                            Dim valeurDestination As Nullable(Of Single) = enreg.item("Valeur")
                            Dim sNomNutriment As String = RenvoieNom(codeNutriment, "NUTRIMENT", "", "", "", False, True, False, "") & " : "
                            Dim ligneDestination As Object = Nothing
                            If Not IsNothing(listeNutrimentsProduitsDestination) AndAlso listeNutrimentsProduitsDestination.Count > 0 Then
                                'Cherche le nutriment dans la liste des nutriments du produit de destination
                                For i As Integer = 0 To listeNutrimentsProduitsDestination.Count - 1
                                    ' A linear search in the pre-delete snapshot for the first row
                                    ' with the same nutrient code.
                                    If listeNutrimentsProduitsDestination(i).Code_nutriment = codeNutriment Then
                                        ligneDestination = listeNutrimentsProduitsDestination(i)
                                        Exit For
                                    End If
                                Next
                                'Si le nutriment n'existe pas sur la destination, on le signale s'il est non nul dans la source
                                If Not IsNothing(ligneDestination) Then
                                    ' A line is added only when both comparisons say the value
                                    ' changed. For example, an old value of 3.2 and a new value of
                                    ' 3.5 adds "name : 3.2 --> 3.5".
                                    If Not IsEquals(ligneDestination.Valeur, valeurDestination) Then

                                        If Not Val(ligneDestination.Valeur) = Val(valeurDestination) Then


                                            'Nutriment existant : on le met à jour et on le signale dans le message 
                                            'si sa valeur est modifiée
                                            If compteur = 0 Then
                                                If Not produitInexistant Then
                                                    sMessage &= vbNewLine
                                                    sMessage &= vbTab & Traduire("Nutriments mis a jour", False, False, "") & " : "
                                                End If
                                                compteur = compteur + 1
                                            End If
                                            sMessage &= vbNewLine & vbTab & vbTab
                                            sMessage &= sNomNutriment
                                            sMessage &= ligneDestination.Valeur
                                            sMessage &= " --> "
                                            If Not IsNothing(valeurDestination) Then
                                                sMessage &= valeurDestination
                                            Else
                                                sMessage &= "Aucune"
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A nutrient missing from the snapshot is reported as "Aucune
                                    ' --> value" only when the new value is non-zero.
                                    If Not IsNothing(valeurDestination) AndAlso valeurDestination <> 0 Then

                                        If compteur = 0 Then
                                            If Not produitInexistant Then
                                                sMessage &= vbNewLine
                                                sMessage &= vbTab & Traduire("Nutriments mis a jour", False, False, "") & " : "
                                            End If
                                            compteur = compteur + 1
                                        End If
                                        sMessage &= vbNewLine & vbTab & vbTab
                                        sMessage &= sNomNutriment
                                        sMessage &= "Aucune"
                                        sMessage &= " --> "
                                        sMessage &= valeurDestination
                                    End If
                                End If
                            Else
                                'Nutriment n'existant pas: on le signale dans le message si valeur create non nulle
                                If Not IsNothing(valeurDestination) AndAlso valeurDestination <> 0 Then

                                    If compteur = 0 Then
                                        If Not produitInexistant Then
                                            sMessage &= vbNewLine
                                            sMessage &= vbTab & Traduire("Nutriments mis a jour", False, False, "") & " : "
                                        End If
                                        compteur = compteur + 1
                                    End If
                                    sMessage &= vbNewLine & vbTab & vbTab
                                    sMessage &= sNomNutriment
                                    sMessage &= "Aucune"
                                    sMessage &= " --> "
                                    sMessage &= valeurDestination
                                End If
                            End If
                        End If
                        ' A failed insert is logged together with its SQL text, and the loop goes
                        ' on with the next nutrient.
                        Try
                            myBaseConnector.LanceRequete(sql)
                        Catch ex As Exception
                            EcritLog(sql)
                            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                        End Try
                    End If
                Next

            Else
                ' With an explicit list, the caller's values are inserted directly. There is no
                ' existence check and no message line.
                For Each nutriment In listeNutrimentsDestination
                    ' Nutrients with no value are skipped, so no row is created for them.
                    If Not IsNothing(nutriment.Valeur) Then
                        Select Case destination
                            Case Location.MONDIAL
                                sql = "Insert into NUTRIMENT_PRODUIT_MONDIAL(Code_nutriment,Code_produit_mondial,MS,Valeur,Valeur_precedente,Statut)  values (" & nutriment.Code_nutriment & _
                                    " , " & codeDestination & " , "
                            Case Location.NATIONAL
                                sql = "Insert into NUTRIMENT_PRODUIT_NATIONAL(Code_nutriment,Code_produit_national,Code_pays,MS,Valeur,Valeur_precedente,Gere_par,Statut)  values (" & nutriment.Code_nutriment & _
                                    " , " & codeDestination & " , " & CODE_PAYS_BASE & " , "
                            Case Location.REGIONAL
                                If source = Location.REGIONAL Then
                                    sql = "Insert into NUTRIMENT_PRODUIT_REGIONAL(Code_nutriment,Code_produit_regional,Code_region,MS,Valeur,Valeur_precedente,Gere_par,Statut)  values ("
                                    sql &= nutriment.Code_nutriment & " , " & codeDestination & " , " & CODE_REGION_BASE & " , "
                                Else
                                    sql = "Insert into NUTRIMENT_PRODUIT_REGIONAL(Code_nutriment,Code_produit_regional,Code_region,MS,Valeur,Valeur_precedente,Gere_par,Statut)  values ("
                                    sql &= nutriment.Code_nutriment & " , " & codeDestination & " , " & codeRegionDestination & " , "
                                End If
                            Case Else
                                sql = "Insert into NUTRIMENT_PRODUIT(Code_nutriment,Code_produit,code_user,code_region_user,MS,Valeur,Valeur_precedente,Gere_par,Statut) values ("
                                sql &= nutriment.Code_nutriment & " , " & codeDestination & " , " & codeUsinetechnicien & "," & codeRegionDestination & " , "
                        End Select
                        If nutriment.Ms Then
                            sql = sql & "1"
                        Else
                            sql = sql & "0"
                        End If
                        sql &= " , " & Replace(nutriment.Valeur.ToString(), ",", ".")
                        ' ValeurDestination goes into Valeur_precedente, and Gere_par comes from
                        ' the list item itself.
                        If IsNothing(nutriment.ValeurDestination) Then
                            sql = sql & ",Null,"
                        Else
                            sql = sql & "," & Replace(nutriment.ValeurDestination.ToString(), ",", ".") & ","
                        End If
                        If Not destination = Location.MONDIAL Then
                            sql = sql & "'" & nutriment.Gere_par & "',1)"
                        Else
                            sql = sql & "1)"
                        End If
                        myBaseConnector.LanceRequete(sql)
                    End If
                Next
            End If

            ' Only a myriade REGIONAL product sent to ELEVEUR gets price types, which are copied
            ' from its regional rows in codeRegionDestination.
            If source = Location.REGIONAL And destination = Location.ELEVEUR Then
                If produit.Myriade Then
                    'Le produit région myriade est décomposé en types de prix myriade vers le produit éleveur
                    sql = "Select * from TYPE_PRIX_PRODUIT_REGIONAL where Code_produit_regional = " & code & " and Code_region = " & codeRegionDestination
                    For Each typePrix In myBaseConnector.GetAllLignes(sql)
                        sql = "Insert into TYPE_PRIX_PRODUIT(Code_produit,Date_prix,Code_type_prix,Montant,code_user,code_region_user,Statut) values ("
                        ' The price date is converted with CDate and written as yyyy/MM/dd. A
                        ' missing amount becomes Null.
                        sql &= codeDestination & " , '" & Format(CDate(typePrix.Item("Date_prix")), "yyyy/MM/dd") & "'," & typePrix.Item("Code_type_prix")
                        If Not IsDBNull(typePrix.Item("Montant")) Then
                            sql &= "," & Replace(typePrix.Item("Montant").ToString(), ",", ".")
                        Else
                            sql &= ",Null"
                        End If
                        sql &= "," & codeUsinetechnicien & "," & codeRegionDestination & ",1)"
                        myBaseConnector.LanceRequete(sql)
                    Next
                End If

            End If


            ' Compositions are rebuilt last, after the component products were transferred by the
            ' recursive calls at the start.
            If source = Location.REGIONAL Then
                If destination = Location.ELEVEUR Then

                    'Décompose les produits composés en produit éleveur en produits composants
                    If produit.Compose Then
                        ' Regional compositions are read in codeRegionDestination, which for a
                        ' REGIONAL source is the product's own region.
                        sql = "Select * from COMPOSITION_PRODUIT_REGIONAL where Code_produit_regional_compose = " & code
                        sql &= " and Code_region = " & codeRegionDestination
                        For Each composition In myBaseConnector.GetAllLignes(sql)
                            Dim nomProduitCompose As String = RenvoieNom(composition.Item("Code_produit_regional_composant"), "PRODUIT_REGIONAL", "", "", "", False, True, False, "")
                            ' The component's regional code goes through RenvoieNom with
                            ' PRODUIT_REGIONAL and then RenvoieCode with PRODUIT. The result is
                            ' concatenated into the INSERT as text.
                            Dim code_produit_composant As String = RenvoieCode(nomProduitCompose, "PRODUIT", "", "", False, True)
                            sql = "Insert into COMPOSITION_PRODUIT(Code_produit_compose,Code_produit_composant,code_user,code_region_user,Taux,Statut) values ("
                            sql &= codeDestination & " , " & code_produit_composant & " , " & codeUsinetechnicien & "," & codeRegionDestination & " , " & composition.Item("Taux") & ",1)"
                            myBaseConnector.LanceRequete(sql)
                        Next
                    End If


                Else
                    ' REGIONAL to REGIONAL: compositions are read in the source region and written
                    ' in the base region.
                    If destination = Location.REGIONAL Then
                        'Décompose les produits composés en produit client en produits composants clients
                        sql = "Select * from COMPOSITION_PRODUIT_REGIONAL where Code_produit_regional_compose = " & code
                        sql &= " and Code_region = " & regionSource.Code_region
                        For Each composition In myBaseConnector.GetAllLignes(sql)
                            ' CODE_REGION_BASE is switched to the source region only for the
                            ' RenvoieNom call. It is restored right after, so RenvoieCode and the
                            ' inserted Code_region run with the base region.
                            Dim regionAux As Integer = CODE_REGION_BASE
                            CODE_REGION_BASE = regionSource.Code_region
                            Dim nomProduitCompose As String = RenvoieNom(composition.Item("Code_produit_composant"), "PRODUIT_REGIONAL", "", "", "", False, True, False, "")
                            CODE_REGION_BASE = regionAux
                            Dim code_produit_composant As String = RenvoieCode(nomProduitCompose, "PRODUIT_REGIONAL", "", "", False, True)
                            sql = "Insert into COMPOSITION_PRODUIT_REGIONAL(Code_produit_regional_compose,Code_produit_composant,Code_region,Taux,Statut) values ("
                            sql &= codeDestination & " , " & code_produit_composant & " , " & CODE_REGION_BASE & " , " & composition.Item("Taux") & ",1)"
                            myBaseConnector.LanceRequete(sql)
                        Next
                    End If
                End If
            Else
                ' ELEVEUR to REGIONAL: compositions are read by composed code and code_user, and
                ' written into codeRegionDestination.
                If destination = Location.REGIONAL And source = Location.ELEVEUR Then

                    'Décompose les produits composés en produit éleveur en produits composants
                    If produit.Compose Then
                        sql = "Select * from COMPOSITION_PRODUIT where Code_produit_compose = " & code & " and code_user = " & _
                            codeUsinetechnicien
                        For Each composition In myBaseConnector.GetAllLignes(sql)
                            Dim nomProduitCompose As String = RenvoieNom(composition.Item("Code_produit_composant"), "PRODUIT", "", "", "", False, True, False, "")
                            Dim code_produit_composant As String = RenvoieCode(nomProduitCompose, "PRODUIT_REGIONAL", "", "", False, True)
                            sql = "Insert into COMPOSITION_PRODUIT_REGIONAL(Code_produit_regional_compose,Code_produit_composant,Code_region,Taux) values ("
                            sql &= codeDestination & " , " & code_produit_composant & " , " & codeRegionDestination & " , " & composition.Item("Taux") & ")"
                            myBaseConnector.LanceRequete(sql)
                        Next
                    End If

                End If

            End If

            ' The message is returned only when every step above finished.
            sReturn = sMessage

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' A failure returns "", the same value as the early return for regionally transferred
            ' ELEVEUR products.
            sReturn = ""

        End Try
        Return sReturn
    End Function

End Class
