' Reads and writes regional product rows through LINQ to SQL data contexts, as the REGIONAL
' implementation of IProduitRepository. Reads look up ProduitRegional rows by product code and
' region and turn them into ProduitSnapshot objects through the two DbContextToSnapshot overloads.
' GetProduit instead builds a full ProduitMetier with ProduitBuilder from the row, its nutrients,
' its forage types and its mineral objectives. Saving goes through EnregistreProduit, which adds
' or updates the row and then rewrites the three child lists by deleting and re-inserting them.
' Deletion removes the child lists before the row. Each step opens its own context and commits on
' its own, and exceptions are logged and returned as False or Nothing.
Imports System.Collections.Generic
Imports LansaTro.Produits.Model

Namespace Produits.Repository
    Partial Public Class ProduitRegionalRepository
        Implements IProduitRepository

        ''' <summary>
        ''' Fixed to REGIONAL, the same location DbContextToSnapshot writes into every Id it builds,
        ''' so snapshots from this repository always report the regional location.
        ''' </summary>
        Public ReadOnly Property Location As EnumsApplication.Location Implements IProduitRepository.Location
            Get
                Return EnumsApplication.Location.REGIONAL
            End Get
        End Property

        ''' <summary>
        ''' Chargement de tous les produits d'une entité depuis la base locale
        ''' </summary>
        Public Function GetListeProduits(obsolete As Boolean,
                                         Optional toutesLesMarques As Boolean = False,
                                         Optional inconnu As Boolean = False,
                                         Optional mineraux As Boolean = False,
                                         Optional baseCDC As Boolean = False,
                                         Optional codeEntite As Integer? = Nothing,
                                         Optional mineralMAC As Boolean = False) As List(Of ProduitSnapshot) Implements IProduitRepository.GetListeProduits

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                ' Starts empty so the in-memory filter below and DbContextToSnapshot always
                ' receive a list; a query that matches no rows gives an empty list, while only an
                ' exception gives Nothing.
                Dim listeProduitDbContext As New List(Of Database.ProduitRegional)

                Using bdd As New Database.ProduitDbContext

                    ' With no entity code, the query reads the base region, so
                    ' GetListeProduits(False) lists the base region's products.
                    If IsNothing(codeEntite) Then codeEntite = CODE_REGION_BASE

                    ' The four branches differ in two filters only: toutesLesMarques drops the
                    ' brand test, and obsolete = True drops the Obsolete test, so obsolete rows
                    ' are added to the result rather than listed alone. Every branch keeps the
                    ' region test, keeps only rows whose Mineral_carte equals mineraux, and sorts
                    ' by Nom.
                    If toutesLesMarques = True Then 'Pour le proconseil (la marque est utilisée)

                        If obsolete = True Then 'On prend en compte tout les produits

                            listeProduitDbContext = (From prod In bdd.ProduitRegional
                                                     Where prod.Code_region = codeEntite And prod.Mineral_carte = mineraux
                                                     Select prod
                                                     Order By prod.Nom).ToList

                        Else 'On ne prend pas en compte les obsolètes

                            listeProduitDbContext = (From prod In bdd.ProduitRegional
                                                     Where prod.Obsolete = False And prod.Code_region = codeEntite And prod.Mineral_carte = mineraux
                                                     Select prod
                                                     Order By prod.Nom).ToList

                        End If

                    Else 'pas de marque

                        ' Without toutesLesMarques, only rows whose Code_marque is
                        ' CODE_MARQUE_DEFAUT or 0 are kept, so products of any other brand are
                        ' left out.
                        If obsolete = True Then

                            listeProduitDbContext = (From prod In bdd.ProduitRegional
                                                     Where prod.Code_region = codeEntite And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0) And prod.Mineral_carte = mineraux
                                                     Select prod
                                                     Order By prod.Nom).ToList

                        Else

                            ' Example: GetListeProduits(False) with its default arguments ends
                            ' here and returns the base region's non-obsolete, non-mineral
                            ' products of the default or zero brand, sorted by name.
                            listeProduitDbContext = (From prod In bdd.ProduitRegional
                                                     Where prod.Obsolete = False And prod.Code_region = codeEntite And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0) And prod.Mineral_carte = mineraux
                                                     Select prod
                                                     Order By prod.Nom).ToList

                        End If

                    End If

                    ' This second filter runs in memory on the list already loaded, and only for
                    ' mineral lists when the Icownic flag is set. The optimisation setting decides
                    ' whether products with or without a Code_evremex_base are kept.
                    If mineraux And GestionInterfaces.ApplicationJalveLio.Icownic Then

                        ' With the optimisation setting on, only rows with no Code_evremex_base
                        ' are kept; with it off, only rows that have one. Each mineral row
                        ' therefore appears in exactly one of the two modes.
                        If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive Then

                            listeProduitDbContext = (From source In listeProduitDbContext
                                                     Where source.Code_evremex_base Is Nothing
                                                     Select source).ToList()

                        Else

                            listeProduitDbContext = (From source In listeProduitDbContext
                                                     Where source.Code_evremex_base IsNot Nothing
                                                     Select source).ToList()

                        End If

                    End If

                End Using

                ' Called after the Using block has closed, which works because ToList has already
                ' loaded the rows into memory.
                Return DbContextToSnapshot(listeProduitDbContext)

            Catch ex As Exception

                ' Any failure in the query or the conversion gives Nothing, not an empty list, so
                ' callers must test for Nothing before iterating.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' No check is made at regional level, so validation always succeeds.
        ''' </summary>
        Public Function ValiderCategorieProduits() As Boolean Implements IProduitRepository.ValiderCategorieProduits

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Return True

        End Function

        ''' <summary>
        ''' The nutrients, objectives and forage types go first, each through its own context and
        ''' commit, and the product row is deleted last. A failure at any step returns False, but
        ''' deletions already committed by the earlier steps stay in place.
        ''' </summary>
        Public Function SupprimerProduit(codeProduit As Id) As Boolean Implements IProduitRepository.SupprimerProduit

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                'Suppression des nutriments propres à ce produit
                If Not SupprimerNutriments(codeProduit) Then Return False

                If Not SupprimerObjectif(codeProduit) Then Return False

                If Not SupprimerTypeMineral(codeProduit) Then Return False

                Using bdd As New Database.ProduitDbContext

                    ' Keyed on product code and region together, since the same product code can
                    ' belong to more than one region.
                    Dim produitASupprimer As Database.ProduitRegional =
                            (From source In bdd.ProduitRegional
                             Where source.Code_produit_regional = codeProduit.CodeElement And source.Code_region = codeProduit.CodeRegion
                             Select source).SingleOrDefault

                    ' If no row matched, SingleOrDefault gives Nothing and DeleteOnSubmit throws.
                    ' The catch below then logs the error and the method returns False.
                    bdd.ProduitRegional.DeleteOnSubmit(produitASupprimer)

                    bdd.SubmitChanges()

                    Return True

                End Using

            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

            End Try

            ' Reached only through the catch, since the Using block returns True after a
            ' successful submit.
            Return False

        End Function

        ''' <summary>
        ''' Loads the row and its three child lists by the snapshot's product code and region, then
        ''' lets ProduitBuilder assemble the business object from them.
        ''' </summary>
        Public Function GetProduit(snapshot As ProduitSnapshot) As ProduitMetier Implements IProduitRepository.GetProduit

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try


                ' This method reads through the Basesandeasy context and its ProduitRegional type,
                ' not through Database.ProduitDbContext like the other methods.
                Using bdd As New Basesandeasy

                    ' Gives Nothing when no row matches; that Nothing is passed on unchanged to
                    ' ChargerDepuisBase.
                    Dim produitBdd As ProduitRegional = (From source In bdd.ProduitRegional
                                                         Where source.Code_produit_regional = snapshot.CodeProduit.CodeElement And source.Code_region = snapshot.CodeProduit.CodeRegion
                                                         Select source).SingleOrDefault

                    ' The child lists use the same code-and-region key as the row. They may come
                    ' back empty, and no existence check on the row happens first.
                    Dim listeNutrimentsBdd As List(Of NutrimentProduitRegional) = (From source In bdd.NutrimentProduitRegional
                                                                                   Where source.Code_produit_regional = snapshot.CodeProduit.CodeElement And source.Code_region = snapshot.CodeProduit.CodeRegion
                                                                                   Select source).ToList

                    Dim listeTypeFourragesBdd As List(Of Integer) = (From source In bdd.ProduitRegionalTypeFourrage
                                                                     Where source.Code_produit_regional = snapshot.CodeProduit.CodeElement And source.Code_region = snapshot.CodeProduit.CodeRegion
                                                                     Select source.Code_type_fourrage).ToList

                    Dim listeObjectifsBdd As List(Of Integer) = (From source In bdd.ProduitRegionalObjectifMineral
                                                                 Where source.Code_produit_regional = snapshot.CodeProduit.CodeElement And source.Code_region = snapshot.CodeProduit.CodeRegion
                                                                 Select source.Code_objectif_mineral).ToList

                    ' Only the codes of the forage types and objectives are passed, while
                    ' nutrients are passed as whole rows with their values.
                    Return New ProduitBuilder().ChargerDepuisBase(produitBdd, listeNutrimentsBdd, listeTypeFourragesBdd, listeObjectifsBdd)

                End Using

            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                ' An error in any of the four queries or in the builder gives Nothing instead of a
                ' partial product.
                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' A missing row gives Nothing with no error logged. Two rows with the same code and region
        ''' make SingleOrDefault throw, so the error is logged and Nothing is returned as well.
        ''' </summary>
        Public Function GetProduitSnapshot(id As Id) As ProduitSnapshot Implements IProduitRepository.GetProduitSnapshot

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Using bdd As New Database.ProduitDbContext

                    Dim produitDbContext As Database.ProduitRegional =
                            (From source In bdd.ProduitRegional
                             Where source.Code_produit_regional = id.CodeElement And source.Code_region = id.CodeRegion
                             Select source).SingleOrDefault

                    Return DbContextToSnapshot(produitDbContext)

                End Using

            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' Only id.CodeRegion is used, so the lookup matches on name within one region. A name used
        ''' twice in that region throws in SingleOrDefault, and the caller gets Nothing, as when the
        ''' name is absent.
        ''' </summary>
        Public Function GetProduitByNom(nom As String,
                                       id As Id) As ProduitSnapshot Implements IProduitRepository.GetProduitByNom

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try


                Using bdd As New Database.ProduitDbContext

                    Dim produitDbContext As Database.ProduitRegional =
                            (From source In bdd.ProduitRegional
                             Where source.Nom = nom And source.Code_region = id.CodeRegion
                             Select source).SingleOrDefault

                    Return DbContextToSnapshot(produitDbContext)

                End Using

            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' Maps one row to a lightweight snapshot, and maps a Nothing row to Nothing so the
        ''' single-row lookups can pass their SingleOrDefault result straight through.
        ''' </summary>
        Private Function DbContextToSnapshot(dbContext As Database.ProduitRegional) As ProduitSnapshot

            If Not IsNothing(dbContext) Then

                ' Only the product code and region come from the row. The technician and country
                ' parts of the Id are always the base constants, and the location is always
                ' REGIONAL.
                Dim codeProduit As New Id(dbContext.Code_produit_regional, CODE_TECHNICIEN_BASE, dbContext.Code_region, CODE_PAYS_BASE, EnumsApplication.Location.REGIONAL)

                ' The third argument is always False and the last is always Nothing. Only Nom,
                ' Obsolete and Mineral_carte are copied from the row.
                Return New ProduitSnapshot(codeProduit, dbContext.Nom, False, dbContext.Obsolete, dbContext.Mineral_carte, Nothing)

            Else

                Return Nothing

            End If

        End Function

        ''' <summary>
        ''' Nothing in gives Nothing out, and an empty list gives an empty list. Otherwise the
        ''' output has one snapshot per row, in the same order, so the Nom sorting done by the
        ''' queries is kept.
        ''' </summary>
        Private Function DbContextToSnapshot(dbcontext As List(Of Database.ProduitRegional)) As List(Of ProduitSnapshot)

            If Not IsNothing(dbcontext) Then

                Dim listeProduit As New List(Of ProduitSnapshot)

                For Each produitDbContext In dbcontext

                    listeProduit.Add(DbContextToSnapshot(produitDbContext))

                Next

                Return listeProduit

            Else

                Return Nothing

            End If

        End Function

        ''' <summary>
        ''' Only produit is used. EstAjout chooses between inserting a new row and updating the
        ''' existing one, and both paths end by rewriting the child lists.
        ''' </summary>
        Public Function EnregistreProduit(produit As ProduitMetier,
                                          sauvegardeRation As Boolean,
                                          nomAChange As Boolean) As Boolean Implements IProduitRepository.EnregistreProduit
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            If produit.EstAjout Then
                Return AjouterProduit(produit)
            Else
                Return ModifierProduit(produit)
            End If

        End Function

        ''' <summary>
        ''' Generates the regional code, inserts the row in one submit, and then saves the child
        ''' lists. The row stays committed even if a list fails to save, because a list failure
        ''' returns False without throwing.
        ''' </summary>
        Private Function AjouterProduit(produit As ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                Using bdd As New Database.ProduitDbContext

                    ' Must run before the row is built, because the generated code is read through
                    ' produit.CodeProduit.CodeElement below and by every child-list save.
                    produit.GenererCodeProduitRegional()

                    Dim produitRegional As New Database.ProduitRegional()

                    With produitRegional
                        ' Each ?. chain stores Nothing in its column when any link is missing. For
                        ' example, a product with no ProprietesRation gets Nothing in
                        ' Code_ingestibilite, Ingestibilite, Prix_kg and Prix_ms.
                        .Code_produit_regional = produit.CodeProduit.CodeElement
                        .Code_region = produit.CodeRegion
                        .Code_categorie = produit.GetCategorie?.Code
                        .Code_evremex_base = produit.MineralProprietes?.CodeBase
                        .Code_evremex_formule = produit.MineralProprietes?.CodeFormule
                        .Code_entite_orig = produit.Origine?.CodeProduit?.CodeEntite
                        .Code_formulation = produit.Code_formulation
                        .Code_gamme_mineral = produit.MineralProprietes?.GammeMineral?.CodeElement
                        .Code_ingestibilite = produit.ProprietesRation?.Ingestibilite?.Code
                        .Code_marque = produit.ProduitPropriete?.Marque?.CodeElement
                        ' MineralProprietes is read here with a plain dot, so it must be set. If
                        ' it is Nothing, this throws and the add ends in the catch.
                        .Code_produit_empliement = produit.MineralProprietes.CodeProduitEmpilement
                        .Code_produit_orig = produit.Origine?.CodeProduit?.CodeElement
                        .Conseil_incorporation = produit.MineralProprietes?.MineralALaCarte?.ConseilIncorporation
                        .Contraint = produit.MineralProprietes?.MineralALaCarte?.Contraint
                        .Date_creation = produit.DatesProduit?.DateCreation
                        ' Date_modif is set to the current time on insert as well as on update,
                        ' while Date_creation comes from the product.
                        .Date_modif = DateTime.Now
                        .Ingestibilite = produit.ProprietesRation?.IngestibiliteActive
                        .Mineral_carte = produit.MineralProprietes?.EstProduitMineral
                        .Mineral_carte_mp = produit.MineralProprietes?.MineralALaCarte?.Mineral_carte_mp
                        .Mini_incorporation = produit.MineralProprietes?.MineralALaCarte?.MiniIncorporation
                        .Nb_decimales = produit.MineralProprietes?.MineralALaCarte?.Nb_decimales
                        .Nom = produit.Nom
                        .Obsolete = produit.TechniciensProprietes?.Obsolete?.EstObsolete
                        .Origine = produit.Origine?.LocationTxt
                        .Prix_kg = produit.ProprietesRation?.Prix?.GetPrix
                        .Prix_ms = produit.ProprietesRation?.Prix?.GetPrixMsChoisi
                        .Code_gescom = produit.ProduitPropriete?.CodeGescom
                        ' Insert rows get Statut 1, and ModifierProduit writes 2 on the rows it
                        ' updates.
                        .Statut = 1
                    End With

                    ' The row is only queued here; SubmitChanges on the next step is what sends
                    ' the insert.
                    bdd.ProduitRegional.InsertOnSubmit(produitRegional)

                    bdd.SubmitChanges()

                End Using

                ' Runs after the Using block has closed, so the lists are written through new
                ' contexts, separate from the row insert.
                Return SauvegarderListesProduit(produit)

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Only an exception reaches this call; a False from SauvegarderListesProduit
                ' returns without it.
                produit.NettoyerCodeProduit()
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Updates the stored row of the product as AjouterProduit fills it (Statut 2 for a
        ''' modification), then saves its lists again.
        ''' </summary>
        Private Function ModifierProduit(produit As ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                Using bdd As New Database.ProduitDbContext

                    ' Single throws when the row is missing or duplicated, so an update of an
                    ' unknown product is logged and returns False.
                    Dim produitRegional As Database.ProduitRegional =
                            (From source In bdd.ProduitRegional
                             Where source.Code_produit_regional = produit.CodeProduit.CodeElement And source.Code_region = produit.CodeRegion
                             Select source).Single

                    ' The code, the region and Date_creation are not touched here, so they keep
                    ' the values written when the row was inserted.
                    With produitRegional
                        .Code_categorie = produit.GetCategorie?.Code
                        .Code_evremex_base = produit.MineralProprietes?.CodeBase
                        .Code_evremex_formule = produit.MineralProprietes?.CodeFormule
                        .Code_entite_orig = produit.Origine?.CodeProduit?.CodeEntite
                        .Code_formulation = produit.Code_formulation
                        .Code_gamme_mineral = produit.MineralProprietes?.GammeMineral?.CodeElement
                        .Code_ingestibilite = produit.ProprietesRation?.Ingestibilite?.Code
                        .Code_marque = produit.ProduitPropriete?.Marque?.CodeElement
                        .Code_produit_empliement = produit.MineralProprietes.CodeProduitEmpilement
                        .Code_produit_orig = produit.Origine?.CodeProduit?.CodeElement
                        .Conseil_incorporation = produit.MineralProprietes?.MineralALaCarte?.ConseilIncorporation
                        .Contraint = produit.MineralProprietes?.MineralALaCarte?.Contraint
                        .Date_modif = DateTime.Now
                        .Ingestibilite = produit.ProprietesRation?.IngestibiliteActive
                        .Mineral_carte = produit.MineralProprietes?.EstProduitMineral
                        .Mineral_carte_mp = produit.MineralProprietes?.MineralALaCarte?.Mineral_carte_mp
                        .Mini_incorporation = produit.MineralProprietes?.MineralALaCarte?.MiniIncorporation
                        .Nb_decimales = produit.MineralProprietes?.MineralALaCarte?.Nb_decimales
                        .Nom = produit.Nom
                        .Obsolete = produit.TechniciensProprietes?.Obsolete?.EstObsolete
                        .Origine = produit.Origine?.LocationTxt
                        .Prix_kg = produit.ProprietesRation?.Prix?.GetPrix
                        .Prix_ms = produit.ProprietesRation?.Prix?.GetPrixMsChoisi
                        .Code_gescom = produit.ProduitPropriete?.CodeGescom
                        .Statut = 2
                    End With

                    ' The row is already tracked by this context, so SubmitChanges alone sends the
                    ' update and no attach call is needed.
                    bdd.SubmitChanges()

                End Using

                ' The lists are rewritten in full on every update, even when only the row's fields
                ' changed.
                Return SauvegarderListesProduit(produit)

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Products of the base region whose category asks for a nutrient they have no value for,
        ''' sorted by name, as the technician-level repository lists them.
        ''' </summary>
        Public Function GetListeProduitsSansNutriments() As List(Of ProduitSnapshot) Implements IProduitRepository.GetListeProduitsSansNutriments

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                Using bdd As New Database.ProduitDbContext

                    ' Only non-obsolete, non-mineral products of the base region are candidates.
                    Dim listeProduits As List(Of Database.ProduitRegional) = (From pr In bdd.ProduitRegional
                                                                            Where pr.Code_region = CODE_REGION_BASE AndAlso pr.Obsolete = False AndAlso pr.Mineral_carte = False
                                                                            Select pr).ToList

                    ' All three tables are loaded completely into memory, and the matching below
                    ' runs in LINQ to Objects rather than in SQL.
                    Dim listeNutriments As List(Of Database.NutrimentProduitRegional) = (From source In bdd.NutrimentProduitRegional
                                                                                       Where source.Code_region = CODE_REGION_BASE
                                                                                       Select source).ToList

                    ' Each NutrimentCategorie row links a category to a nutrient that products of
                    ' that category are expected to carry.
                    Dim listeNutrimentCategories As List(Of Database.NutrimentCategorie) = bdd.NutrimentCategorie.ToList

                    ' A product is listed when at least one nutrient required by its category has
                    ' no row for it. Example: if category 4 requires nutrients 10 and 11 and a
                    ' product of category 4 only has a row for 10, it is returned. The nutrient
                    ' list is already limited to the base region, so matching on the product code
                    ' alone is enough.
                    Return DbContextToSnapshot((From pr In listeProduits
                                                Where listeNutrimentCategories.Any(Function(nc) nc.Code_categorie = pr.Code_categorie AndAlso
                                                    Not listeNutriments.Any(Function(np) np.Code_produit_regional = pr.Code_produit_regional AndAlso np.Code_nutriment = nc.Code_nutriment))
                                                Order By pr.Nom
                                                Select pr).ToList)

                End Using

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Any failure gives Nothing, and ErrorMessage is used here as in GetListeProduits.
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Saves nutrients, then forage types, then objectives, and stops at the first failure.
        ''' Lists saved before a failure stay committed.
        ''' </summary>
        Private Function SauvegarderListesProduit(produit As ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' SauvegarderNutriments skips nutrients whose Valeur is Nothing, so those nutrients
            ' have no row afterwards and GetListeProduitsSansNutriments can report the product.
            If Not SauvegarderNutriments(produit) Then Return False

            If Not SauvegarderTypeMineral(produit) Then Return False

            If Not SauvegarderObjectif(produit) Then Return False

            Return True

        End Function

        ''' <summary>
        ''' Existing nutrients are deleted in the same transaction as the inserts of the new ones,
        ''' so a failed insert keeps them.
        ''' </summary>
        Private Function SauvegarderNutriments(produit As ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                Using bdd As New Database.ProduitDbContext
                    ' The connection is opened by hand so that BeginTransaction can be called on
                    ' it, and both SubmitChanges calls below then run inside that transaction.
                    bdd.Connection.Open()
                    bdd.Transaction = bdd.Connection.BeginTransaction()

                    'On supprime tous les nutriments liés au code produit avant de les insérer, pas de risque de doublons dans la BDD
                    bdd.NutrimentProduitRegional.DeleteAllOnSubmit(From source In bdd.NutrimentProduitRegional
                                                                   Where source.Code_produit_regional = produit.CodeProduit.CodeElement And source.Code_region = produit.CodeProduit.CodeRegion
                                                                   Select source)
                    bdd.SubmitChanges()

                    For Each source In produit.ListeNutriments

                        ' Only nutrients with a value are stored. A nutrient cleared in the
                        ' product therefore disappears from the table instead of being saved as an
                        ' empty value.
                        If Not IsNothing(source.Valeur) Then

                            Dim nutrimentProduitRegional As New Database.NutrimentProduitRegional() With {
                                .Code_nutriment = source.CodeNutriment,
                                .Code_produit_regional = produit.CodeProduit.CodeElement,
                                .Code_region = produit.CodeRegion,
                                .Gere_par = source.GereParTxt,
                                .Ms = source.Ms,
                                .Valeur = source.Valeur,
                                .Valeur_precedente = source.ValeurPrecedente,
                                .Statut = 1
                            }

                            bdd.NutrimentProduitRegional.InsertOnSubmit(nutrimentProduitRegional)

                        End If

                    Next

                    ' All nutrient inserts are committed together with the delete.
                    bdd.SubmitChanges()
                    bdd.Transaction.Commit()

                End Using

                Return True

            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Deletes and inserts in two separate contexts without a shared transaction. A failed
        ''' insert leaves the product with no forage-type rows.
        ''' </summary>
        Private Function SauvegarderTypeMineral(produit As ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                'On supprime tous les type de fourrage liés au code produit avant de les insérer, pas de risque de doublons dans la BDD
                If Not SupprimerTypeMineral(produit.CodeProduit) Then Return False

                ' A missing list is treated as empty, so the old rows are removed and none are
                ' added.
                If IsNothing(produit.MineralProprietes?.ListeTypeFourrages) Then Return True

                Using bdd As New Database.ProduitDbContext

                    ' Each forage-type code in the list becomes one row, keyed on product code and
                    ' region, and all rows are sent in a single SubmitChanges.
                    For Each typeFourrage In produit.MineralProprietes?.ListeTypeFourrages

                        Dim produitRegionalTypeFourrage As New Database.ProduitRegionalTypeFourrage() With {
                                .Code_type_fourrage = typeFourrage,
                                .Code_produit_regional = produit.CodeProduit.CodeElement,
                                .Code_region = produit.CodeRegion,
                                .Statut = 1
                            }

                        bdd.ProduitRegionalTypeFourrage.InsertOnSubmit(produitRegionalTypeFourrage)

                    Next

                    bdd.SubmitChanges()

                End Using

                Return True

            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return False

            End Try
        End Function

        ''' <summary>
        ''' Follows the same delete-then-insert pattern as SauvegarderTypeMineral, but for the
        ''' mineral objectives.
        ''' </summary>
        Private Function SauvegarderObjectif(produit As ProduitMetier) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try

                If Not SupprimerObjectif(produit.CodeProduit) Then Return False

                ' Without ListeObjectifs, the save ends after the deletion and reports success.
                If IsNothing(produit.MineralProprietes?.ListeObjectifs) Then Return True

                Using bdd As New Database.ProduitDbContext

                    For Each objectif In produit.MineralProprietes?.ListeObjectifs

                        Dim produitRegionalObjectif As New Database.ProduitRegionalObjectifMineral() With {
                                .Code_objectif_mineral = objectif,
                                .Code_produit_regional = produit.CodeProduit.CodeElement,
                                .Code_region = produit.CodeRegion,
                                .Statut = 1
                            }

                        bdd.ProduitRegionalObjectifMineral.InsertOnSubmit(produitRegionalObjectif)

                    Next

                    bdd.SubmitChanges()

                End Using

                Return True

            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return False

            End Try
        End Function

        ''' <summary>
        ''' Removes every nutrient row of the product in the region given by the Id. Finding no rows
        ''' is not an error, and the method still returns True.
        ''' </summary>
        Private Function SupprimerNutriments(codeProduit As Id) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                'Suppression des nutriments propres à ce produit
                Using bdd As New Database.ProduitDbContext

                    ' The rows are loaded into memory before being deleted, so LINQ to SQL sends
                    ' one DELETE per row on submit.
                    Dim listeProduitARetirer As List(Of Database.NutrimentProduitRegional) =
                            (From source In bdd.NutrimentProduitRegional
                             Where source.Code_produit_regional = codeProduit.CodeElement And source.Code_region = codeProduit.CodeRegion
                             Select source).ToList


                    bdd.NutrimentProduitRegional.DeleteAllOnSubmit(listeProduitARetirer)

                    bdd.SubmitChanges()

                End Using

                Return True
            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Deletes the product's forage-type rows. It is called by SupprimerProduit and, before
        ''' each re-insert, by SauvegarderTypeMineral.
        ''' </summary>
        Private Function SupprimerTypeMineral(codeProduit As Id) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                'Suppression des types de fourrage propres à ce produit
                Using bdd As New Database.ProduitDbContext

                    Dim listeProduitARetirer As List(Of Database.ProduitRegionalTypeFourrage) =
                            (From source In bdd.ProduitRegionalTypeFourrage
                             Where source.Code_produit_regional = codeProduit.CodeElement And source.Code_region = codeProduit.CodeRegion
                             Select source).ToList


                    bdd.ProduitRegionalTypeFourrage.DeleteAllOnSubmit(listeProduitARetirer)

                    bdd.SubmitChanges()

                End Using

                Return True
            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Deletes the product's mineral-objective rows. It is called by SupprimerProduit and,
        ''' before each re-insert, by SauvegarderObjectif.
        ''' </summary>
        Private Function SupprimerObjectif(codeProduit As Id) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                'Suppression des objectifs propres à ce produit
                Using bdd As New Database.ProduitDbContext

                    Dim listeProduitARetirer As List(Of Database.ProduitRegionalObjectifMineral) =
                            (From source In bdd.ProduitRegionalObjectifMineral
                             Where source.Code_produit_regional = codeProduit.CodeElement And source.Code_region = codeProduit.CodeRegion
                             Select source).ToList


                    bdd.ProduitRegionalObjectifMineral.DeleteAllOnSubmit(listeProduitARetirer)

                    bdd.SubmitChanges()

                End Using

                Return True
            Catch ex As Exception

                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Does nothing at regional level, so products are never archived here.
        ''' </summary>
        Public Sub ArchiverProduit(produitAArchiver As Model.ProduitSnapshot) Implements IProduitRepository.ArchiverProduit
            'Pas de gestion régional
        End Sub

        ''' <summary>
        ''' No usage check is made at regional level, so every product can be deleted.
        ''' </summary>
        Public Function EstProduitSupprimable(produitChoisi As ProduitSnapshot) As Boolean Implements IProduitRepository.EstProduitSupprimable
            Return True
        End Function

        ''' <summary>
        ''' Always reports the product as unused in calculations, whatever the code given.
        ''' </summary>
        Public Function EstProduitUtiliseCalcul(codeProduit As Id) As Boolean Implements IProduitRepository.EstProduitUtiliseCalcul
            Return False
        End Function
    End Class
End Namespace
