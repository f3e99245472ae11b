Imports LansaTro.Produits.Model
Imports LansaTro.Evremex.DAO

Namespace Produits.Repository
    Partial Public MustInherit Class ProduitAbstraitRepository
        Implements IProduitRepository

        ''' <summary>
        ''' Supplies the context for the database path of GetListeProduits, for
        ''' GetListeProduitsSansNutriments and for GetProduit. The other methods here create a new
        ''' ProduitDbContext themselves. Every caller wraps the result in a Using block and disposes
        ''' it, so an implementation must return a context that nothing else keeps using afterwards.
        ''' </summary>
        Friend MustOverride Function RenvoieSource() As Database.ProduitDbContext

#Region "Accesseur"

        ''' <summary>
        ''' Hard-wired: this repository always reports ELEVEUR, whatever the derived class or its
        ''' source.
        ''' </summary>
        Public ReadOnly Property Location As EnumsApplication.Location Implements IProduitRepository.Location
            Get
                Return EnumsApplication.Location.ELEVEUR
            End Get
        End Property

#End Region

#Region "Get"

        ''' <summary>
        ''' Récupère une liste de produits disponibles en se basant sur une liste de paramétres fournie
        ''' </summary>
        ''' <param name="obsolete"></param>
        ''' <param name="toutesLesMarques"></param>
        ''' <param name="inconnu"></param>
        ''' <param name="mineraux"></param>
        ''' <param name="baseCDC"></param>
        ''' <param name="mineralMAC"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetListeProduits(
            ByVal obsolete As Boolean,
            Optional ByVal toutesLesMarques As Boolean = False,
            Optional inconnu As Boolean = False,
            Optional mineraux As Boolean = False,
            Optional baseCDC As Boolean = False,
            Optional codeEntite As Integer? = Nothing,
            Optional mineralMAC As Boolean = False
            ) As List(Of ProduitSnapshot) Implements IProduitRepository.GetListeProduits

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim listProduits As List(Of Database.Produit)
            Dim listResult As List(Of Database.Produit)

            ' Allowed brand codes for the restricted query: the default brand and 0. Only the
            ' branch taken when toutesLesMarques is False reads it. Contains on a local list
            ' becomes an IN test in the generated SQL.
            Dim listCodeTech As List(Of Integer) = New List(Of Integer) From
            {
                Declarations.CODE_MARQUE_DEFAUT,
                0
            }

            ' Every failure in either branch, or in the snapshot conversion, ends in the single
            ' catch below.
            Try
                ' The Evremex path needs both mineraux and mineralMAC. On that path obsolete,
                ' toutesLesMarques and baseCDC play no part, and the product list comes from the
                ' recipe parameters instead of the PRODUIT filters below. If only mineraux is set,
                ' the database path runs with Mineral_carte = True instead.
                If mineraux AndAlso mineralMAC Then
                    ' Can be Nothing when loading fails inside ChargerListeMinerauxEvremex, which
                    ' logs the error itself and returns Nothing.
                    listProduits = Me.ChargerListeMinerauxEvremex()
                Else
                    ' The context from the derived class is disposed at End Using. The lists are
                    ' materialised with ToList before that point, so no query runs against a
                    ' disposed context.
                    Using maBase As Database.ProduitDbContext = Me.RenvoieSource()
                        If toutesLesMarques Then
                            ' All brands: products of the base technician and region that match
                            ' the archived, mineral and CDC flags and whose Statut is not 3, the
                            ' value SupprimerProduit writes. Rows are sorted by name.
                            listProduits = (From pr In maBase.Produit
                                            Where
                                            ' This is the two-argument If. If a compared column is
                                            ' nullable and holds NULL, the comparison yields
                                            ' Nothing, and If turns that into False, so the row is
                                            ' dropped. For example, a row whose Base_cdc is NULL
                                            ' is left out even when baseCDC is False.
                                            If(
                                            pr.Obsolete = obsolete AndAlso
                                            pr.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                            pr.Code_region_user = CODE_REGION_BASE AndAlso
                                            pr.Statut <> 3 AndAlso
                                            pr.Mineral_carte = mineraux AndAlso
                                            pr.Base_cdc = baseCDC,
                                            False)
                                            Select pr
                                            Order By pr.Nom).ToList
                        Else
                            ' Same filter as the all-brands query, plus a brand restriction to
                            ' listCodeTech. Products of any other brand code are left out.
                            listProduits = (From pr In maBase.Produit
                                            Where
                                            If(
                                            pr.Obsolete = obsolete AndAlso
                                            pr.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                            pr.Code_region_user = CODE_REGION_BASE AndAlso
                                            pr.Statut <> 3 AndAlso
                                            listCodeTech.Contains(pr.Code_marque) AndAlso
                                            pr.Mineral_carte = mineraux AndAlso
                                            pr.Base_cdc = baseCDC,
                                            False)
                                            Select pr
                                            Order By pr.Nom).ToList
                        End If


                    End Using
                End If

                ' inconnu keeps only uncategorised products, those with Code_categorie 0. The
                ' filter runs in memory after the query, and Where preserves the name order from
                ' the database.
                If inconnu AndAlso Not IsNothing(listProduits) Then
                    listResult = listProduits.Where(Function(source) source.Code_categorie = 0).Select(Function(source) source).ToList
                Else
                    ' Without inconnu the list passes through unchanged. On the Evremex path this
                    ' can include Nothing.
                    listResult = listProduits
                End If

                ' On transforme les objets de la DB en objets Snapshot
                Return ProduitBuilder.DbContextToSnapshot(listResult)
            Catch ex As Exception
                ' On any error the caller gets Nothing rather than an empty list, so callers must
                ' test for it before iterating.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Builds the mineral list from the Evremex recipe parameters. It loads every Mineral_carte
        ''' product of the base technician and region whose Statut is not 3, whatever its archived
        ''' or CDC flags. RenvoieProduitsDepuisEvremex then keeps one adjusted copy per matching
        ''' parameter. This method opens its own ProduitDbContext instead of calling RenvoieSource.
        ''' </summary>
        Private Function ChargerListeMinerauxEvremex() As List(Of Database.Produit)
            Try
                Dim lstProduitsFinal As List(Of Database.Produit)

                Using maBase As New Database.ProduitDbContext
                    ' Sorted by name. When several products share the same base and formula codes,
                    ' the first one by name is the one taken for a parameter.
                    Dim listProduitMineraux As List(Of Database.Produit) = (From pr In maBase.Produit
                                                                            Where
                                                                                If(
                                                                            pr.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                                                            pr.Code_region_user = CODE_REGION_BASE AndAlso
                                                                            pr.Statut <> 3 AndAlso
                                                                            pr.Mineral_carte = True,
                                                                                False)
                                                                            Select pr
                                                                            Order By pr.Nom).ToList

                    ' Parameters decide the result. Their order and their count, not this product
                    ' query, fix which rows are returned and in what order.
                    Dim listParametres As List(Of EvremexRecetteParametres) = EvremexRepository.GetListeProduits

                    ' Runs while the context is still open, although the matching itself only
                    ' reads the in-memory list.
                    lstProduitsFinal = RenvoieProduitsDepuisEvremex(listParametres, listProduitMineraux)
                End Using

                Return lstProduitsFinal
            Catch ex As Exception
                ' Errors from the query or from the parameter load are logged here, and the caller
                ' receives Nothing.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Joins recipe parameters to mineral products on the pair (Code_evremex_base,
        ''' Code_evremex_formule). The first product with both codes equal is cloned and given the
        ''' parameter's name, comment, price and recipe code. A parameter with no match adds
        ''' nothing, and a parameter appearing twice adds two entries. Example: a parameter whose
        ''' EvremexRecetteX has base 5 and formula 12 yields the clone of the first product, by
        ''' name, with base 5 and formula 12.
        ''' </summary>
        Private Function RenvoieProduitsDepuisEvremex(ListeParametres As List(Of EvremexRecetteParametres), listeProduitMineraux As List(Of Database.Produit)) As List(Of Database.Produit)

            Dim listeProduitMineraux_local As List(Of Database.Produit)

            Dim iCodeMin, iCodeFormule As Integer

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' The result starts empty, so an empty parameter list or no match at all gives an
            ' empty list, not Nothing.
            listeProduitMineraux_local = New List(Of Database.Produit)

            For Each parametre In ListeParametres
                ' EvremexRecetteX takes precedence. EvremexRecetteRegionalX is read only when
                ' EvremexRecetteX is Nothing, and its regional base and formula codes are used
                ' instead.
                If Not IsNothing(parametre.EvremexRecetteX) Then
                    iCodeMin = parametre.EvremexRecetteX.Code_evremex_base
                    iCodeFormule = parametre.EvremexRecetteX.Code_evremex_formule
                ElseIf Not IsNothing(parametre.EvremexRecetteRegionalX) Then
                    iCodeMin = parametre.EvremexRecetteRegionalX.Code_evremex_base_regional
                    iCodeFormule = parametre.EvremexRecetteRegionalX.Code_evremex_formule_regional
                End If
                ' Created for each parameter, but added to the result only after being replaced by
                ' a clone, so a parameter without a match contributes nothing.
                Dim produitMinerauxTrouve As New Database.Produit
                For Each minerauxTrouve In listeProduitMineraux
                    ' Both codes must be equal. A product with the right base but another formula
                    ' is not taken.
                    If minerauxTrouve.Code_evremex_base = iCodeMin AndAlso minerauxTrouve.Code_evremex_formule = iCodeFormule Then
                        produitMinerauxTrouve = minerauxTrouve.Clone
                        ' The parameter's name, comment and price are written onto the object
                        ' returned by Clone, not onto minerauxTrouve.
                        produitMinerauxTrouve.Nom = parametre.Nom
                        produitMinerauxTrouve.Conseil_incorporation = parametre.Commentaire
                        ' The price comes from the recipe parameter, and Prix_ms is forced to
                        ' False for every returned entry.
                        produitMinerauxTrouve.Prix_kg = parametre.PrixProduit
                        produitMinerauxTrouve.Prix_ms = False
                        ' CodeRecette records which recipe parameter produced this entry, since
                        ' several entries can come from one product.
                        produitMinerauxTrouve.CodeRecette = parametre.Code_evremex_recette_parametres
                        listeProduitMineraux_local.Add(produitMinerauxTrouve)
                        ' Exit For stops at the first match, so each parameter yields at most one
                        ' entry.
                        Exit For
                    End If
                Next
            Next

            Return listeProduitMineraux_local

        End Function

        ''' <summary>
        ''' Récupère la liste des produits dont des nutriments obligatoires ne sont pas renseignés
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetListeProduitsSansNutriments() As List(Of ProduitSnapshot) Implements IProduitRepository.GetListeProduitsSansNutriments

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' Produits contenant un nutriment
            Dim listeAvecNutriment As List(Of Database.Produit)

            ' Produits ne contenant pas de nutriment
            Dim listeSansNutriment As New List(Of Database.Produit)

            Dim listCodeTech As List(Of Integer) = New List(Of Integer) From
            {
                Declarations.CODE_MARQUE_DEFAUT,
                0
            }
            Try
                ' The context from RenvoieSource is used for three queries. All are materialised
                ' with ToList before the in-memory comparison, so the loops below issue no further
                ' database reads.
                Using maBase As Database.ProduitDbContext = Me.RenvoieSource()
                    ' Candidate products are those of the base technician and region that are not
                    ' archived, not regional, not mineral, not CDC, and whose Statut is not 3.
                    ' They are ordered by Code_produit so they can be walked in step with the
                    ' nutrient rows.
                    listeAvecNutriment = (From pr In maBase.Produit
                                          Where If(pr.Obsolete = False AndAlso
                                          pr.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                          pr.Code_region_user = CODE_REGION_BASE AndAlso
                                          pr.Regional = False AndAlso
                                          pr.Statut <> 3 AndAlso
                                          pr.Mineral_carte = False AndAlso
                                          pr.Base_cdc = False, False)
                                          Select pr
                                          Order By pr.Code_produit).ToList

                    ' Every NutrimentProduit row of those same candidates, joined to PRODUIT on
                    ' product, user and region under the same conditions and ordered by
                    ' Code_produit. Both lists share one order, which the single-pass cursor below
                    ' depends on. Changing either Order By would break the matching.
                    Dim listeNutrimentProduit As List(Of Database.NutrimentProduit) = (From source In maBase.NutrimentProduit
                                                                                       From sourceProd In maBase.Produit
                                          Where If(source.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                          source.Code_region_user = CODE_REGION_BASE AndAlso
                                          source.Code_produit = sourceProd.Code_produit AndAlso
                                          source.Code_user = sourceProd.Code_user AndAlso
                                          source.Code_region_user = sourceProd.Code_region_user AndAlso
                                          sourceProd.Mineral_carte = False AndAlso
                                          sourceProd.Statut <> 3 AndAlso
                                          sourceProd.Base_cdc = False AndAlso
                                          sourceProd.Obsolete = False AndAlso
                                          sourceProd.Regional = False, False)
                                          Select source
                                          Order By source.Code_produit).ToList

                    ' All category-to-nutrient requirements are loaded once and then filtered per
                    ' product in memory.
                    Dim listeNutrimentCategories As List(Of Database.NutrimentCategorie) = (From source In maBase.NutrimentCategorie
                                                                                            Select source
                                                                                            Order By source.Code_categorie, source.Code_nutriment).ToList

                    ' Cursor into listeNutrimentProduit that marks where the current product's
                    ' rows begin. It only moves forward, so all nutrient rows are read in one pass
                    ' across every product.
                    Dim iDebut As Integer = 0

                    ' On parcourt la liste de tous les produits ayant un nutriment
                    For Each produit In listeAvecNutriment

                        ' On obtient la liste des nutriments obligatoires pour le produit courant
                        Dim listeNutrimentsCateg As List(Of Integer) = (From source In listeNutrimentCategories
                                                                        Where source.Code_categorie = produit.Code_categorie
                                                                        Select source.Code_nutriment).ToList

                        ' On obtient la liste des nutriments actuellement présent dans la base pour le produit test
                        Dim listeNutrimentsProd As New List(Of Integer)

                        ' On parcourt la liste des nutriments produit jusqu'a trouver tous ceux concernant le produit courant
                        For iNut As Integer = iDebut To listeNutrimentProduit.Count - 1

                            ' Collects the consecutive rows carrying the current product's code,
                            ' starting at iDebut. The first row with another code becomes the new
                            ' iDebut and stops the scan. Example with row codes 4,4,7,7,9: product
                            ' 4 takes indices 0 and 1 and leaves iDebut at 2. Product 5 meets 7 at
                            ' index 2, keeps iDebut at 2 and gets an empty list. Product 7 then
                            ' takes indices 2 and 3 and leaves iDebut at 4.
                            If listeNutrimentProduit(iNut).Code_produit = produit.Code_produit Then
                                listeNutrimentsProd.Add(listeNutrimentProduit(iNut).Code_nutriment)
                            Else : iDebut = iNut
                                ' produit courant trouvé préalablement, on passe au suivant
                                Exit For
                            End If

                        Next

                        ' On vérifie que les nutriments obligatoire dans la table NUTRIMENT_CATEGORIE sont tous enregistré pour le produit dans NUTRIMENT_PRODUCT
                        ' On compare les éléments de la liste Nutriment categorie et la liste nutriment du produit
                        For Each nutrimentCateg In listeNutrimentsCateg

                            ' on vérifie si on a trouvé le nutriment dans la table NUTRIMENT_PRODUCT
                            Dim bTrouve As Boolean = False

                            ' Linear search over the product's nutrient codes. Once bTrouve is
                            ' True it stays True for the rest of the loop.
                            For Each nutrimentProd In listeNutrimentsProd

                                If nutrimentCateg = nutrimentProd Then
                                    bTrouve = True
                                End If

                            Next
                            ' Si aucune valeur n'a été trouvé dans la table NutrimentProduit, on ajoute a la liste de produit
                            If Not bTrouve Then
                                ' One missing required nutrient is enough: the product is added
                                ' once, and its remaining requirements are not checked. A product
                                ' whose category has no required nutrients is never added, even if
                                ' it has no nutrient rows at all.
                                listeSansNutriment.Add(produit)
                                Exit For
                            End If

                        Next

                    Next

                    ' On trie la liste de résultat en ordre alphabétique
                    listeSansNutriment = listeSansNutriment.OrderBy(Function(source) source.Nom).ToList
                End Using

                ' On transforme les objets de la DB en objets Snapshot
                Return ProduitBuilder.DbContextToSnapshot(listeSansNutriment)
            Catch ex As Exception
                ' As in GetListeProduits, errors give Nothing rather than an empty list.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Charge le produit complet (nutriments, types de fourrage et objectifs minéraux) du snapshot
        ''' </summary>
        Public Function GetProduit(snapshot As ProduitSnapshot) As ProduitMetier Implements IProduitRepository.GetProduit

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                ' The snapshot's code gives the three-part key (element, user, region). That key
                ' is used both for the PRODUIT row and for each linked list loaded below.
                Dim id As Id = snapshot.CodeProduit
                Dim produit As Database.Produit
                Using maBase As Database.ProduitDbContext = Me.RenvoieSource()
                    ' Single throws when no row, or more than one row, matches the key. The catch
                    ' then turns that into a Nothing result.
                    produit = (From source In maBase.Produit
                               Where source.Code_produit = id.CodeElement AndAlso
                               source.Code_user = id.CodeUser AndAlso
                               source.Code_region_user = id.CodeRegion
                               Select source).Single
                End Using

                ' The three lists come from the helpers below, each in a new context opened after
                ' this one is disposed. Those helpers return empty lists on error, so a failed
                ' list load gives a product without that list instead of Nothing. Forage-type and
                ' mineral-objective rows are reduced to their codes before being handed to the
                ' builder.
                Return New ProduitBuilder().ChargerDepuisBase(produit,
                                                              GetListeNutriments(id.CodeElement, id.CodeUser, id.CodeRegion),
                                                              GetListeTypesFourrage(id.CodeElement, id.CodeUser, id.CodeRegion).Select(Function(source) source.Code_type_fourrage).ToList,
                                                              GetListeObjectifsMineral(id.CodeElement, id.CodeUser, id.CodeRegion).Select(Function(source) source.Code_objectif_mineral).ToList)

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Récupère un snapshot de produit en se basant sur un codeProduit, un codeUser et un codeRegionUser
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetProduitSnapshot(id As Id) As ProduitSnapshot Implements IProduitRepository.GetProduitSnapshot

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim result As Database.Produit
            Try
                ' Uses a new ProduitDbContext rather than RenvoieSource. No Statut filter applies,
                ' so a product with Statut 3 is still found by its key.
                Using maBase As New Database.ProduitDbContext
                    ' SingleOrDefault gives Nothing when no row matches and throws when several
                    ' do. The throw ends in the catch, which returns Nothing.
                    result = (From source In maBase.Produit
                              Where source.Code_produit = id.CodeElement AndAlso
                              source.Code_user = id.CodeUser AndAlso
                              source.Code_region_user = id.CodeRegion
                              Select source).SingleOrDefault

                    ' The snapshot is built inside the Using block, so the context is still open
                    ' while the row is converted.
                    Return ProduitBuilder.DbContextToSnapshot(result)
                End Using

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Finds a product by name within the user and region of id; id.CodeElement takes no part
        ''' in the lookup. Products with Statut 3 are ignored. If two products with Statut other
        ''' than 3 share the name for that user and region, SingleOrDefault throws, and the method
        ''' logs the error and returns Nothing.
        ''' </summary>
        Public Function GetProduitByNom(nom As String, id As Id) As ProduitSnapshot Implements IProduitRepository.GetProduitByNom

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim result As Database.Produit
            Try
                Using maBase As New Database.ProduitDbContext
                    result = (From source In maBase.Produit
                              Where
                        ' The NULL handling here is the same two-argument If as in
                        ' GetListeProduits: a comparison that yields Nothing counts as False.
                        If(
                            source.Nom = nom AndAlso
                              source.Code_user = id.CodeUser AndAlso
                              source.Code_region_user = id.CodeRegion AndAlso
                              source.Statut <> 3,
                              False
                              )
                              Select source).SingleOrDefault

                    Return ProduitBuilder.DbContextToSnapshot(result)
                End Using

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Récupère une liste de produits parmi une liste de codeProduit
        ''' </summary>
        ''' <param name="listeCodes"></param>
        ''' <param name="codeUser"></param>
        ''' <param name="codeRegionUser"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetListeProduits(listeCodes As List(Of Integer), codeUser As Integer, codeRegionUser As Integer) As List(Of Database.Produit)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim listProduits As List(Of Database.Produit)

            Try
                Using maBase As New Database.ProduitDbContext
                    ' Contains becomes an IN list of the given codes, so an empty listeCodes
                    ' matches nothing and returns an empty list. There is no Statut or Obsolete
                    ' filter here, so archived products and products with Statut 3 are returned
                    ' too.
                    listProduits = (From source In maBase.Produit
                                    Where listeCodes.Contains(source.Code_produit) AndAlso
                                    source.Code_user = codeUser AndAlso
                                    source.Code_region_user = codeRegionUser
                                    Select source).ToList

                End Using

                ' The result is plain database rows, not snapshots, unlike the other overload of
                ' GetListeProduits.
                Return listProduits

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Unlike the other overload, errors give an empty list rather than Nothing, so a
                ' caller cannot tell a failure from no match.
                Return New List(Of Database.Produit)
            End Try

        End Function

        ''' <summary>
        ''' Récupération de la liste des éléments de la table des nutriments par rapport à un code_produit, code_user et code_user_region
        ''' </summary>
        ''' <param name="codeProduit">ID du produit à charger</param>
        ''' <param name="codeUser"></param>
        ''' <param name="codeRegion"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetListeNutriments(codeProduit As Integer, codeUser As Integer, codeRegion As Integer) As List(Of Database.NutrimentProduit)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim listeRetour As List(Of Database.NutrimentProduit)

            Try
                Using maBase As New Database.ProduitDbContext
                    ' No Statut filter applies: every nutrient row stored under the three-part key
                    ' is returned.
                    listeRetour = (From source In maBase.NutrimentProduit
                                   Where source.Code_produit = codeProduit AndAlso
                                   source.Code_user = codeUser AndAlso
                                   source.Code_region_user = codeRegion
                                   Select source).ToList
                End Using

                Return listeRetour

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' The empty list on error lets GetProduit still build the product, minus its
                ' nutrients.
                Return New List(Of Database.NutrimentProduit)
            End Try
        End Function

        ''' <summary>
        ''' Récupération de la liste des éléments de la table des type_fourrage
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetListeTypesFourrage(codeProduit As Integer, codeUser As Integer, codeRegion As Integer) As List(Of Database.ProduitTypeFourrage)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim listeRetour As List(Of Database.ProduitTypeFourrage)

            Try
                Using maBase As New Database.ProduitDbContext
                    ' Same key filter as the nutrient query, on the forage-type link table.
                    listeRetour = (From source In maBase.ProduitTypeFourrage
                                   Where source.Code_produit = codeProduit AndAlso
                                   source.Code_user = codeUser AndAlso
                                   source.Code_region_user = codeRegion
                                   Select source).ToList
                End Using

                Return listeRetour

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' An empty list on error means GetProduit passes an empty code list to the
                ' builder.
                Return New List(Of Database.ProduitTypeFourrage)
            End Try
        End Function

        ''' <summary>
        ''' Récupération de la liste des éléments de la table des objectif_mineral type_fourrage
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetListeObjectifsMineral(codeProduit As Integer, codeUser As Integer, codeRegion As Integer) As List(Of Database.ProduitObjectifMineral)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim listeRetour As List(Of Database.ProduitObjectifMineral)

            Try
                Using maBase As New Database.ProduitDbContext
                    ' Same key filter again, on the mineral-objective link table.
                    listeRetour = (From source In maBase.ProduitObjectifMineral
                                   Where source.Code_produit = codeProduit AndAlso
                                   source.Code_user = codeUser AndAlso
                                   source.Code_region_user = codeRegion
                                   Select source).ToList
                End Using

                Return listeRetour

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' An empty list on error, as with the other two list loaders.
                Return New List(Of Database.ProduitObjectifMineral)
            End Try
        End Function

#End Region

#Region "Ajouter"

        ''' <summary>
        ''' Ajoute le produit passé en paramètre.
        ''' </summary>
        ''' <param name="objetProduit">Objet produit à charger</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function AjouterProduit(objetProduit As Database.Produit) As Boolean

            ' This Friend overload takes a ready-made row and is separate from the private
            ' AjouterProduit(ProduitMetier) used by EnregistreProduit. It only inserts the row: no
            ' code is generated and no linked list is written, so the row's key must already be
            ' set.
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext
                    maBase.Produit.InsertOnSubmit(objetProduit)
                    ' Insert and commit happen in one SubmitChanges. A key clash or constraint
                    ' error goes to the catch and returns False.
                    maBase.SubmitChanges()
                End Using

                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Ajoute les nutriments associés lorsqu'un produit est modifié parce que c'est une ration.
        ''' </summary>
        ''' <param name="objetNutriments">Object Nutriments à charger</param>
        ''' <remarks></remarks>
        Friend Sub AjouterNutriments(objetNutriments As List(Of Database.NutrimentProduit))

            ' Adds rows only, leaving any existing rows for the product untouched. Errors are
            ' logged but never reported to the caller, since this is a Sub.
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext

                    For Each nutriment In objetNutriments
                        maBase.NutrimentProduit.InsertOnSubmit(nutriment)

                    Next

                    ' One SubmitChanges covers the whole list, so an empty list commits nothing.
                    maBase.SubmitChanges()
                End Using

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' Ajoute les types de fourrages associés lorsqu'un produit est modifié parce que c'est une ration.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Sub AjouterTypeFourrage(objetTypeFourrage As List(Of Database.ProduitTypeFourrage))

            ' Same pattern as AjouterNutriments, for forage-type links: insert only, one commit,
            ' and failures are logged but not reported.
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext

                    For Each typeFourrage In objetTypeFourrage
                        maBase.ProduitTypeFourrage.InsertOnSubmit(typeFourrage)

                    Next

                    maBase.SubmitChanges()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' Ajoute les Objectifs Minéraux associés lorsqu'un produit est modifié parce que c'est une ration.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Sub AjouterObjectifMineral(objetObjectifMineral As List(Of Database.ProduitObjectifMineral))

            ' Same pattern again, for mineral-objective links.
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext

                    For Each objectifMineral In objetObjectifMineral
                        maBase.ProduitObjectifMineral.InsertOnSubmit(objectifMineral)
                    Next

                    maBase.SubmitChanges()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

        End Sub

#End Region

#Region "Enregistrer"

        ''' <summary>
        ''' Enregistre le produit selon le fait que le produit provient d'une ration ou non
        ''' </summary>
        ''' <param name="produit"></param>
        ''' <param name="sauvegardeRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function EnregistreProduit(produit As Model.ProduitMetier, sauvegardeRation As Boolean, nomAChange As Boolean) As Boolean Implements IProduitRepository.EnregistreProduit

            ' A new product (EstAjout) is inserted together with its lists. An existing product is
            ' updated. With sauvegardeRation, the update also pushes a changed name into
            ' calculation info. nomAChange matters only on that ration path.
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If produit.EstAjout Then
                ' Resolves to the private ProduitMetier overload, not to the Friend overload that
                ' takes a Database.Produit.
                Return AjouterProduit(produit)
            Else
                If sauvegardeRation Then
                    Return ModifierProduitRation(produit, nomAChange)
                Else
                    Return ModifierProduit(produit)
                End If
            End If

        End Function

        ''' <summary>
        ''' Enregistre un produit qui va être ajouté en DB
        ''' </summary>
        ''' <param name="produit">Le produit à réaliser l'ajout</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function AjouterProduit(produit As Model.ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext

                    ' Les objets à enregistrer
                    Dim produitx As Database.Produit

                    ' Must run before produitx is built, because the row's Code_produit is read
                    ' from produit.CodeProduit straight after.
                    produit.GenererCodeProduit()

                    ' Au moment ou l'ajout est lancé, le CodeProduit réel n'est pas encore connu
                    ' On charge donc le CodeProduit via la procédure générique
                    produitx = New Database.Produit With
                        {
                            .Code_produit = produit.CodeProduit.CodeElement,
                            .Code_user = produit.CodeUser,
                            .Code_region_user = produit.CodeRegion,
                            .Code_region = produit.CodeRegion,
                            .Affiche = produit.TechniciensProprietes?.Affiche,
                            .Archivage_manuel = produit.TechniciensProprietes?.Archivage_manuel,
                            .Base_cdc = produit.MineralProprietes?.MineralALaCarte?.BaseCDC,
                            .CodeRecette = produit.CodeRecette,
                            .Code_calcul = produit.ProprietesRation?.CodeCalcul,
                            .Code_categorie = produit.GetCategorie()?.Code,
                            .Code_evremex_base = produit.MineralProprietes?.CodeBase,
                            .Code_evremex_formule = produit.MineralProprietes?.CodeFormule,
                            .Code_eleveur = produit.TechniciensProprietes?.Eleveur?.CodeElement,
                            .Code_entite_orig = produit.Origine?.CodeProduit?.CodeEntite,
                            .Code_formulation = produit.Code_formulation,
                            .Code_gamme_mineral = produit.MineralProprietes?.GammeMineral?.CodeElement,
                            .Code_ingestibilite = produit.ProprietesRation?.Ingestibilite?.Code,
                            .Code_marque = produit.ProduitPropriete?.Marque?.CodeElement,
                            .Code_produit_empliement = produit.MineralProprietes?.CodeProduitEmpilement,
                            .Code_produit_orig = produit.Origine?.CodeProduit?.CodeElement,
                            .Code_technicien = produit.CodeUser,
                            .Conseil_incorporation = produit.MineralProprietes?.MineralALaCarte?.ConseilIncorporation,
                            .Contraint = produit.MineralProprietes?.MineralALaCarte?.Contraint,
                            .Date_archivage = produit.TechniciensProprietes?.Obsolete?.DateArchivage,
                            .Date_creation = produit.DatesProduit?.DateCreation,
                            .Date_derniere_utilisation = produit.DatesProduit?.DateDerniereUtilisation,
                            .Date_modif = Date.Now,
                            .Ingestibilite = produit.ProprietesRation?.IngestibiliteActive,
                            .Mineral_carte = produit.MineralProprietes?.EstProduitMineral,
                            .Mineral_carte_mp = produit.MineralProprietes?.MineralALaCarte?.Mineral_carte_mp,
                            .Mini_incorporation = produit.MineralProprietes?.MineralALaCarte?.MiniIncorporation,
                            .Nb_decimales = produit.MineralProprietes?.MineralALaCarte?.Nb_decimales,
                            .Nom = produit.Nom,
                            .Obsolete = produit.TechniciensProprietes?.Obsolete?.EstObsolete,
                            .Origine = produit.Origine?.LocationTxt,
                            .Posologie = produit.MineralProprietes?.MineralALaCarte?.Posologie,
                            .Prix_kg = produit.ProprietesRation?.Prix?.GetPrix,
                            .Prix_ms = produit.ProprietesRation?.Prix?.GetPrixMsChoisi,
                            .Regional = produit.TechniciensProprietes?.Regional,
                            .Transfert_manuel = produit.TechniciensProprietes?.Transfert_manuel,
                            .Statut = 1
                        }

                    ' Le produit est inséré dans la DB
                    maBase.Produit.InsertOnSubmit(produitx)
                    ' Each ?. chain above leaves its column Nothing when an intermediate object is
                    ' missing; for instance, a product without MineralProprietes gets no Evremex
                    ' codes. Statut 1 marks a new row. Code_technicien repeats CodeUser, and
                    ' Code_region repeats CodeRegion. The row is committed here on its own, before
                    ' any list.
                    maBase.SubmitChanges()

                End Using

                ' The product row is already committed when the lists are saved. A False from the
                ' list saves is returned directly without reaching the catch, so the row stays in
                ' place and NettoyerCodeProduit is not called.
                Return Me.SauvegarderListesProduit(produit)

            Catch ex As Exception

                ' Reached for failures in code generation, in building the row or in the insert
                ' itself. The temporary code is cleared below so the object does not keep a code
                ' that has no row.
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                ' on prévient la classe métier de l'erreur, elle doit nullifier son codeProduit temporaire.
                produit.NettoyerCodeProduit()

                Return False
            End Try

        End Function

        ''' <summary>As ModifierProduit; a new name also goes to PRODUIT_CALCUL_INFO of the non-archived calculations using the product.</summary>
        Private Function ModifierProduitRation(produit As Model.ProduitMetier, nomAChange As Boolean) As Boolean
            ' The product update runs and commits first. If it fails, nothing else is done.
            If Not ModifierProduit(produit) Then Return False
            ' Without a name change, the ration path is the same as ModifierProduit.
            If Not nomAChange Then Return True
            Try
                Dim code As Integer = produit.CodeProduit.CodeElement
                ' Collects the distinct codes of the base technician and region's non-archived
                ' calculations that list this product in ProduitCalcul. Rows are matched on
                ' calculation, user and region. Archived calculations keep the old product name.
                Dim calculs As List(Of Integer) = (From c In db.Calcul, pc In db.ProduitCalcul
                                                   Where pc.Code_produit = code AndAlso c.Code_user = CODE_TECHNICIEN_BASE AndAlso c.Code_region_user = CODE_REGION_BASE AndAlso
                                                       c.Code_calcul = pc.Code_calcul AndAlso c.Code_user = pc.Code_user AndAlso c.Code_region_user = pc.Code_region_user AndAlso c.Archive = False
                                                   Select c.Code_calcul).Distinct.ToList
                ' Renames only the ProduitCalculInfo rows of this product inside those
                ' calculations, and Statut 2 marks them as modified. calculs is a local list, so
                ' Contains becomes an IN test; with no calculation found, nothing changes.
                For Each info In db.ProduitCalculInfo.Where(Function(i) i.Code_produit = code AndAlso i.Code_user = CODE_TECHNICIEN_BASE AndAlso i.Code_region_user = CODE_REGION_BASE AndAlso calculs.Contains(i.Code_calcul))
                    info.Nom_produit = produit.Nom
                    info.Statut = 2
                Next
                ' One commit covers all renamed rows. A failure here returns False even though the
                ' product update from ModifierProduit is already saved.
                db.SubmitChanges()
                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Met à jour en DB le produit existant comme AjouterProduit le remplit (Statut 2 pour une modification), puis ses listes
        ''' </summary>
        Private Function ModifierProduit(produit As Model.ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext

                    ' Single throws if the key matches no row, and the catch turns that into
                    ' False.
                    Dim produitx As Database.Produit = (From source In maBase.Produit
                                                        Where source.Code_produit = produit.CodeProduit.CodeElement AndAlso
                                                        source.Code_user = produit.CodeUser AndAlso
                                                        source.Code_region_user = produit.CodeRegion
                                                        Select source).Single

                    ' Same field mapping as AjouterProduit, except for the key, Code_technicien,
                    ' Code_region and Date_creation, which keep their stored values. A missing
                    ' intermediate object overwrites its column rather than keeping the stored
                    ' value.
                    With produitx
                        .Affiche = produit.TechniciensProprietes?.Affiche
                        .Archivage_manuel = produit.TechniciensProprietes?.Archivage_manuel
                        .Base_cdc = produit.MineralProprietes?.MineralALaCarte?.BaseCDC
                        .CodeRecette = produit.CodeRecette
                        .Code_calcul = produit.ProprietesRation?.CodeCalcul
                        .Code_categorie = produit.GetCategorie()?.Code
                        .Code_evremex_base = produit.MineralProprietes?.CodeBase
                        .Code_evremex_formule = produit.MineralProprietes?.CodeFormule
                        .Code_eleveur = produit.TechniciensProprietes?.Eleveur?.CodeElement
                        .Code_entite_orig = produit.Origine?.CodeProduit?.CodeEntite
                        .Code_formulation = produit.Code_formulation
                        .Code_gamme_mineral = produit.MineralProprietes?.GammeMineral?.CodeElement
                        .Code_ingestibilite = produit.ProprietesRation?.Ingestibilite?.Code
                        .Code_marque = produit.ProduitPropriete?.Marque?.CodeElement
                        .Code_produit_empliement = produit.MineralProprietes?.CodeProduitEmpilement
                        .Code_produit_orig = produit.Origine?.CodeProduit?.CodeElement
                        .Conseil_incorporation = produit.MineralProprietes?.MineralALaCarte?.ConseilIncorporation
                        .Contraint = produit.MineralProprietes?.MineralALaCarte?.Contraint
                        .Date_archivage = produit.TechniciensProprietes?.Obsolete?.DateArchivage
                        .Date_derniere_utilisation = produit.DatesProduit?.DateDerniereUtilisation
                        .Date_modif = Date.Now
                        .Ingestibilite = produit.ProprietesRation?.IngestibiliteActive
                        .Mineral_carte = produit.MineralProprietes?.EstProduitMineral
                        .Mineral_carte_mp = produit.MineralProprietes?.MineralALaCarte?.Mineral_carte_mp
                        .Mini_incorporation = produit.MineralProprietes?.MineralALaCarte?.MiniIncorporation
                        .Nb_decimales = produit.MineralProprietes?.MineralALaCarte?.Nb_decimales
                        .Nom = produit.Nom
                        .Obsolete = produit.TechniciensProprietes?.Obsolete?.EstObsolete
                        .Origine = produit.Origine?.LocationTxt
                        .Posologie = produit.MineralProprietes?.MineralALaCarte?.Posologie
                        .Prix_kg = produit.ProprietesRation?.Prix?.GetPrix
                        .Prix_ms = produit.ProprietesRation?.Prix?.GetPrixMsChoisi
                        .Regional = produit.TechniciensProprietes?.Regional
                        .Transfert_manuel = produit.TechniciensProprietes?.Transfert_manuel
                        ' Statut 2 marks the row as modified. Inserts use 1 and SupprimerProduit
                        ' uses 3.
                        .Statut = 2
                    End With

                    ' The row is committed before the lists, as on insert. A later list failure
                    ' therefore returns False with the row already updated.
                    maBase.SubmitChanges()

                End Using

                Return Me.SauvegarderListesProduit(produit)

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Sauvegarde toutes les listes du produit
        ''' </summary>
        ''' <param name="produit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SauvegarderListesProduit(produit As Model.ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' Order is nutrients, then forage types, then mineral objectives. The first False
            ' stops the chain, and saves already done stay committed.
            If Not Me.SauvegarderNutriments(produit) Then
                Return False
            ElseIf Not Me.SauvegarderTypeMineral(produit) Then
                Return False
            ElseIf Not Me.SauvegarderObjectif(produit) Then
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Permet de charger les nutriments de la base par rapport aux nutriments passé dans l'objet produit
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SauvegarderNutriments(produit As Model.ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext
                    ' The old links are deleted in the same transaction as the inserts below, so a
                    ' failed insert keeps them.
                    maBase.Connection.Open()
                    ' The transaction must be attached to the context before the first
                    ' SubmitChanges so that both the delete and the inserts run inside it. Commit
                    ' is the final step.
                    maBase.Transaction = maBase.Connection.BeginTransaction()

                    ' On supprime les liaisons entre le produit et les nutriments déjà présents dans la base
                    maBase.NutrimentProduit.DeleteAllOnSubmit(From source In maBase.NutrimentProduit
                                                              Where source.Code_produit = produit.CodeProduit.CodeElement AndAlso
                                                              source.Code_user = produit.CodeProduit.CodeUser AndAlso
                                                              source.Code_region_user = produit.CodeProduit.CodeRegion)
                    ' The delete is submitted first, inside the transaction, so the old rows are
                    ' gone before new rows with the same product key are inserted.
                    maBase.SubmitChanges()

                    ' Pour chaque valeur de la collection de nutriment de l'objet produit on enregistre dans la base
                    For Each nutriment In produit.ListeNutriments
                        ' Nutrients without a Valeur are not written. Because all old rows were
                        ' deleted, clearing a value removes that nutrient's row. Each written row
                        ' gets Statut 1, even on a modification.
                        If Not IsNothing(nutriment.Valeur) Then
                            Dim nutrimentProduit As New Database.NutrimentProduit With {
                                .Code_nutriment = nutriment.CodeNutriment,
                                .Code_produit = produit.CodeProduit.CodeElement,
                                .Code_user = produit.CodeUser,
                                .Code_region_user = produit.CodeRegion,
                                .Gere_par = nutriment.GereParTxt,
                                .Ms = nutriment.Ms,
                                .Valeur = nutriment.Valeur,
                                .Valeur_precedente = nutriment.ValeurPrecedente,
                                .Statut = 1
                            }

                            maBase.NutrimentProduit.InsertOnSubmit(nutrimentProduit)
                        End If

                    Next

                    maBase.SubmitChanges()
                    ' Until Commit, neither the delete nor the inserts are final.
                    maBase.Transaction.Commit()
                End Using

                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Permet de charger les types de fourrage de la base par rapport aux types de fourrage passé dans l'objet produit
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SauvegarderTypeMineral(produit As Model.ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' Unlike SauvegarderNutriments, there is no shared transaction here.
            ' SupprimerTypeMineral commits the delete in its own context first, so if the inserts
            ' below fail, the product is left with no forage types.
            Try
                ' On supprime les liaisons entre le produit et les typeMineral déjà présents dans la base
                If Not Me.SupprimerTypeMineral(produit.CodeProduit) Then Return False

                ' Si objectif Minéral n'est pas disponible on retourne Vrai
                If Not produit.EstObjectifMineralDisponible Then
                    ' When mineral objectives are not available, the old forage types have still
                    ' been removed and none are written, so the product ends with none.
                    Return True
                End If

                ' on vérifie que la variable est renseigné car pas obligatoire
                If IsNothing(produit.MineralProprietes?.ListeTypeFourrages) Then
                    ' A Nothing list, which also covers MineralProprietes being Nothing, likewise
                    ' leaves the product with no rows and returns True.
                    Return True
                End If

                Using maBase As New Database.ProduitDbContext
                    ' Pour chaque type de fourrage de l'objet produit on enregistre dans la base
                    For Each typeMineraux In produit.MineralProprietes?.ListeTypeFourrages
                        ' Each code becomes one row with Statut 1. Repeated codes in the list are
                        ' not filtered out.
                        Dim produitTypeFourrage As New Database.ProduitTypeFourrage With {
                                .Code_type_fourrage = typeMineraux,
                                .Code_produit = produit.CodeProduit.CodeElement,
                                .Code_user = produit.CodeUser,
                                .Code_region_user = produit.CodeRegion,
                                .Statut = 1
                            }

                        maBase.ProduitTypeFourrage.InsertOnSubmit(produitTypeFourrage)
                    Next

                    ' One SubmitChanges covers all inserts for this product.
                    maBase.SubmitChanges()
                End Using

                Return True

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Permet de charger les objectifs mineraux de la base par rapport aux objectifs mineraux passé dans l'objet produit
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SauvegarderObjectif(produit As Model.ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' Same sequence as SauvegarderTypeMineral. SupprimerObjectif commits the delete on its
            ' own first, so a failed insert leaves the product without objectives.
            Try
                ' On supprime les liaisons entre le produit et les objectifs minéraux déjà présents dans la base
                If Not Me.SupprimerObjectif(produit.CodeProduit) Then Return False

                ' Si objectif Minéral n'est pas disponible on retourne Vrai
                If Not produit.EstObjectifMineralDisponible Then
                    ' Gated by the same EstObjectifMineralDisponible flag as the forage types,
                    ' after the old objectives have been removed.
                    Return True
                End If

                ' on vérifie que la variable est renseigné car pas obligatoire
                If IsNothing(produit.MineralProprietes?.ListeObjectifs) Then
                    ' A Nothing list leaves the product with no objective rows and returns True.
                    Return True
                End If

                Using maBase As New Database.ProduitDbContext
                    ' Pour chaque objectif de l'objet produit on enregistre dans la base
                    For Each objectif In produit.MineralProprietes?.ListeObjectifs
                        ' One row per objective code, with Statut 1. Repeated codes are written as
                        ' they come.
                        Dim objectifProduit As New Database.ProduitObjectifMineral With {
                                .Code_objectif_mineral = objectif,
                                .Code_produit = produit.CodeProduit.CodeElement,
                                .Code_user = produit.CodeUser,
                                .Code_region_user = produit.CodeRegion,
                                .Statut = 1
                            }

                        maBase.ProduitObjectifMineral.InsertOnSubmit(objectifProduit)
                    Next

                    ' One commit covers all objective inserts.
                    maBase.SubmitChanges()
                End Using

                Return True

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

#End Region

#Region "Supprimer"

        ''' <summary>
        ''' Marque le produit indiqué comme supprimé
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SupprimerProduit(codeProduit As Id) As Boolean Implements IProduitRepository.SupprimerProduit

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext
                    ' FirstOrDefault, unlike the Single used elsewhere, returns the first row if
                    ' the key matches several.
                    Dim produitSupprime As Database.Produit = (From source In maBase.Produit
                                                               Where source.Code_produit = codeProduit.CodeElement AndAlso
                                                               source.Code_user = codeProduit.CodeUser AndAlso
                                                               source.Code_region_user = codeProduit.CodeRegion
                                                               Select source).FirstOrDefault

                    ' A product that is not found changes nothing, yet the method still returns
                    ' True.
                    If Not IsNothing(produitSupprime) Then
                        ' Deletion is logical: Statut 3, which the list and name queries above
                        ' filter out, while key lookups still find the row. Linked nutrients,
                        ' forage types and objectives are left in place.
                        produitSupprime.Statut = 3
                        maBase.SubmitChanges()
                    End If
                End Using

                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Supprime toute la liste des TypeMineraux pour le codeProduit indiqué
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SupprimerTypeMineral(codeProduit As Id) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext
                    Dim listeTypeMineraux As List(Of Database.ProduitTypeFourrage)

                    ' The rows are loaded before being deleted. DeleteAllOnSubmit then issues one
                    ' DELETE per loaded row.
                    listeTypeMineraux = (From source In maBase.ProduitTypeFourrage
                                       Where source.Code_produit = codeProduit.CodeElement AndAlso
                                       source.Code_user = codeProduit.CodeUser AndAlso
                                       source.Code_region_user = codeProduit.CodeRegion
                                       Select source).ToList

                    ' An empty list leaves SubmitChanges with nothing to do, and the method
                    ' returns True.
                    maBase.ProduitTypeFourrage.DeleteAllOnSubmit(listeTypeMineraux)
                    maBase.SubmitChanges()
                End Using

                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Supprime toute la liste des objectifs minéraux pour le codeProduit indiqué
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SupprimerObjectif(codeProduit As Id) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext
                    Dim listeObjectifs As List(Of Database.ProduitObjectifMineral)

                    ' Same load-then-delete pattern as SupprimerTypeMineral, on the objective link
                    ' table.
                    listeObjectifs = (From source In maBase.ProduitObjectifMineral
                                       Where source.Code_produit = codeProduit.CodeElement AndAlso
                                       source.Code_user = codeProduit.CodeUser AndAlso
                                       source.Code_region_user = codeProduit.CodeRegion
                                       Select source).ToList

                    ' Committed in this context alone. A caller cannot roll this back if its
                    ' inserts fail afterwards.
                    maBase.ProduitObjectifMineral.DeleteAllOnSubmit(listeObjectifs)
                    maBase.SubmitChanges()
                End Using

                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

#End Region

#Region "Cas d'utilisation dans la DB"

        ''' <summary>
        ''' Vérifie si on a le droit de supprimer le produit
        ''' </summary>
        ''' <param name="produitChoisi"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function EstProduitSupprimable(produitChoisi As ProduitSnapshot) As Boolean Implements IProduitRepository.EstProduitSupprimable

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' On vérifie si le produit est un produit régional
            ' on ne peut pas le supprimer si nous sommes technicien de base
            If produitChoisi.Regional Then Return False

            ' Only the lock tables and EVREMEX_CDC are checked. Use in compositions, in
            ' EVREMEX_CDC_PRODUIT or in PRODUIT_EXPLOITATION does not block deletion, unlike in
            ' EstProduitUtilise.
            Return Not Me.EstProduitUtiliseVerrou(produitChoisi.CodeProduit.CodeElement, produitChoisi.CodeProduit.CodeUser, produitChoisi.CodeProduit.CodeRegion)

        End Function

        ''' <summary>
        ''' Vérifie si le produit peut être archivé ou pas
        ''' </summary>
        ''' <param name="codeProd"></param>
        ''' <param name="codeUserProduit"></param>
        ''' <param name="codeRegionProduit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function EstProduitUtilise(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' Checks run in order and stop at the first use found: lock tables and EVREMEX_CDC,
            ' then compositions and EVREMEX_CDC_PRODUIT, then PRODUIT_EXPLOITATION.
            If Me.EstProduitUtiliseVerrou(codeProd, codeUserProduit, codeRegionProduit) Then
                Return True
            ElseIf Me.EstProduitUtiliseComposition(codeProd, codeUserProduit, codeRegionProduit) Then
                Return True
            ElseIf Me.EstProduitUtiliseExploitation(codeProd, codeUserProduit, codeRegionProduit) Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Function EstProduitUtiliseCalcul(codeProduit As Id) As Boolean Implements IProduitRepository.EstProduitUtiliseCalcul
            ' Same test as the deletion check, but without the rule for regional products.
            Return Me.EstProduitUtiliseVerrou(codeProduit.CodeElement, codeProduit.CodeUser, codeProduit.CodeRegion)
        End Function

        Private Function EstProduitUtiliseVerrou(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' Tables where any row for the product key counts as a use. They are tried in this
            ' order, and the first hit ends the search.
            Dim lstTablesVerrous As String() =
            {
                 "PRODUIT_CALCUL",
                 "PRODUIT_CALCUL_INFO",
                 "QUANTITE_PRODUIT_ITK",
                 "TRANSITION_ITK"
            }

            Dim requete As String

            For Each table In lstTablesVerrous
                ' The integer codes are concatenated into the SQL text. For example, codes 42, 7
                ' and 3 give "SELECT * from PRODUIT_CALCUL where Code_produit = 42 and Code_user =
                ' 7 and Code_region_user = 3".
                requete = "SELECT * from " & table & " where Code_produit = " & codeProd
                requete = requete & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
                ' A True from IsLigneExists counts as a use and returns immediately, so the
                ' remaining tables are not queried.
                If myBaseConnector.IsLigneExists(requete) Then
                    Return True
                End If
            Next

            ' on teste à la fin le produit parce que lui il peut théoriquement être utilisé dans un calcul pas actif de ration
            If Me.EstProduitUtiliseCDC(codeProd, codeUserProduit, codeRegionProduit) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Covers two things: the product used as a component of another product (matched on
        ''' Code_produit_composant, not Code_produit), and its presence in EVREMEX_CDC_PRODUIT. The
        ''' second query runs only when the first finds nothing.
        ''' </summary>
        Private Function EstProduitUtiliseComposition(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim requete As String

            requete = "SELECT * from COMPOSITION_PRODUIT where Code_produit_composant = " & codeProd
            requete = requete & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
            If myBaseConnector.IsLigneExists(requete) Then
                Return True
            Else
                requete = "SELECT * from EVREMEX_CDC_PRODUIT where Code_produit = " & codeProd
                requete = requete & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
                If myBaseConnector.IsLigneExists(requete) Then
                    Return True
                Else
                    Return False
                End If
            End If

        End Function

        Private Function EstProduitUtiliseExploitation(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim requete As String

            ' One query on PRODUIT_EXPLOITATION, with the same key columns as the other checks.
            requete = "SELECT * from PRODUIT_EXPLOITATION where Code_produit = " & codeProd
            requete = requete & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
            If myBaseConnector.IsLigneExists(requete) Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Function EstProduitUtiliseCDC(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim requete As String

            ' Called last by EstProduitUtiliseVerrou, after the four lock tables.
            requete = "SELECT * from EVREMEX_CDC where Code_produit = " & codeProd
            requete = requete & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
            If myBaseConnector.IsLigneExists(requete) Then
                Return True
            Else
                Return False
            End If

        End Function


#End Region

        ''' <summary>
        ''' Always returns True: no category is checked, and only the call is logged.
        ''' </summary>
        Public Function ValiderCategorieProduits() As Boolean Implements IProduitRepository.ValiderCategorieProduits
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Return True
        End Function

#Region "Archivage"

        ''' <summary>
        ''' Permet d'archiver un produit à partir de l'objet snapshot
        ''' </summary>
        ''' <param name="produitAArchiver"></param>
        ''' <remarks></remarks>
        Public Sub ArchiverProduit(produitAArchiver As ProduitSnapshot) Implements IProduitRepository.ArchiverProduit

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using maBase As New Database.ProduitDbContext
                    ' FirstOrDefault: a missing product leaves everything unchanged and raises no
                    ' error.
                    Dim produitModifie As Database.Produit = (From source In maBase.Produit
                                                              Where source.Code_produit = produitAArchiver.CodeProduit.CodeElement AndAlso
                                                              source.Code_user = produitAArchiver.CodeProduit.CodeUser AndAlso
                                                              source.Code_region_user = produitAArchiver.CodeProduit.CodeRegion
                                                              Select source).FirstOrDefault

                    If Not IsNothing(produitModifie) Then
                        ' Archiving sets Obsolete, which the nutrient check and GetListeProduits
                        ' with obsolete False exclude. It also stamps Date_archivage and marks the
                        ' row modified with Statut 2; linked lists stay unchanged.
                        produitModifie.Obsolete = True
                        produitModifie.Date_archivage = Date.Now
                        produitModifie.Statut = 2

                        maBase.SubmitChanges()
                    End If
                End Using
            Catch ex As Exception
                ' Errors are logged and GestionBase.DiscardInsertsAndDeletes is called. This Sub
                ' gives its caller no signal that anything failed.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
            End Try

        End Sub

#End Region

    End Class
End Namespace
