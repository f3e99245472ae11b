' Builds ProduitMetier domain objects, either from stored regional or technician rows with their
' nutrient rows and type/objective lists, or blank for a new product. Each build assembles the
' parts in the same order: Id, technician properties, price and ration properties, dates, origin
' snapshot, mineral properties, product properties and nutrient list. Lookup helpers use the
' navigation object already loaded on a row when present, and otherwise fetch it by code. Nutrient
' lists are laid out over the nutrient catalogue sorted by display order, so a product gets one
' entry per catalogue nutrient even when nothing is stored for it.
Imports EnumsApplication
Imports LansaTro.BaseRepository

Namespace Produits.Model

   Public Class ProduitBuilder


#Region "Chargement depuis la base"

      ''' <summary>
      ''' Builds a regional product. The id uses the base technician and base country with the row's
      ''' region, and the technician properties stay at their defaults. Lookups receive the row's
      ''' loaded navigation objects (IngestibiliteX, GammeMineralX, CategorieX, MarqueX), so a
      ''' repository fetch happens only when one of them is Nothing.
      ''' </summary>
      Friend Function ChargerDepuisBase(produit As ProduitRegional, listeNutrimentsBase As List(Of NutrimentProduitRegional), listeTypes As List(Of Integer), listeObjectifs As List(Of Integer)) As ProduitMetier
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         '-----TechniciensProprietes-----
         Dim id As Id = New Id(produit.Code_produit_regional, CODE_TECHNICIEN_BASE, produit.Code_region, CODE_PAYS_BASE, Location.REGIONAL)
         Dim techniciensProprietes As TechniciensProprietes = New TechniciensProprietes

         '-----ProprietesRation-----
         Dim MS As Single = BaseRepository.NutrimentProduitRegionalRepository.RenvoieMSProduitRegional(produit.Code_produit_regional, produit.Code_region)
         Dim prix As Prix = New Prix(produit.Prix_kg, produit.Prix_ms, MS, produit.Nb_decimales)

         Dim proprietesRation As ProprietesRation =
            New ProprietesRation(prix,
                                 GetIngestibilite(produit.Code_ingestibilite, produit.IngestibiliteX),
                                 produit.Ingestibilite.GetValueOrDefault(False))

         '-----DateProduit-----
         Dim dateProduit As DateProduit = New DateProduit(produit.Date_creation, produit.Date_modif, Nothing)
         Dim origine As ProduitSnapshot = Nothing
         ' The origin is resolved only when an origin product code is stored. A missing entity
         ' code becomes 0, and the Origine letter picks the location inside RenvoieOrigine.
         If Not IsNothing(produit.Code_produit_orig) Then
            origine = RenvoieOrigine(produit.Code_produit_orig.GetValueOrDefault(), produit.Code_entite_orig.GetValueOrDefault(), produit.Origine)
         End If

         '-----MineralProprietes-----
         'Mineral carte
         Dim mineralDisponible As Boolean = Not EstMineralDisponible(id, produit.Mineral_carte)
         ' The dosage and base arguments are Nothing and False here, whereas the technician
         ' overload passes the row's Posologie and Base_cdc.
         Dim mineralCarte As MineralALaCarte = New MineralALaCarte(produit.Mini_incorporation,
                                                                   produit.Conseil_incorporation,
                                                                   produit.Contraint,
                                                                   produit.Mineral_carte_mp,
                                                                   Nothing, False,
                                                                   produit.Nb_decimales,
                                                                   False, mineralDisponible)

         ' The EvreMex product code is always Nothing for regional rows; the adapter and
         ' formula codes come from the row.
         Dim mineralProprietes As MineralProprietes = New MineralProprietes(mineralOptimisation:=produit.Mineral_carte,
                                                                            gammeMineral:=GetGammeMineral(produit.Code_gamme_mineral, produit.GammeMineralX),
                                                                            mineralALaCarte:=mineralCarte,
                                                                            codeBase:=produit.Code_evremex_base,
                                                                            codeFormule:=produit.Code_evremex_formule,
                                                                            codeProduitEmpilement:=Nothing, codeRecette:=Nothing,
                                                                            listeTypesFourrage:=listeTypes,
                                                                            listeObjectifs:=listeObjectifs)

         '-----ProduitProprietes-----
         Dim produitProprietes As ProduitProprietes = New ProduitProprietes(New NomProduit(produit.Nom),
                                               GetCategorie(produit.Code_categorie, produit.CategorieX),
                                               GetMarque(produit.Code_marque, produit.MarqueX),
                                               produit.Code_formulation,
                                               produit.Code_gescom)

         '-----Nutriments-----
         Dim nutriments As List(Of NutrimentProduit) = ChargerListeNutrimentsDepuisBase(listeNutrimentsBase, Location.REGIONAL)

         '-----Création de l'objet-----
         'Visiblement, dans le cas du REGIONAL, le mineral n'est pas CristaMix (celui-ci est toujours issu du NATIONAL)
         Return New ProduitMetier(id,
                                 techniciensProprietes,
                                 proprietesRation,
                                 dateProduit,
                                 origine,
                                 produitProprietes,
                                 mineralProprietes,
                                 nutriments,
                                 False)

      End Function

      ''' <summary>
      ''' Builds a technician product from its stored row, as the regional version does, with the
      ''' row's own user and region in the id and ELEVEUR location. The dry matter used by the
      ''' price is the stored value of nutrient 1.
      ''' </summary>
      Friend Function ChargerDepuisBase(produit As Database.Produit, listeNutrimentsBase As List(Of Database.NutrimentProduit), listeTypes As List(Of Integer), listeObjectifs As List(Of Integer)) As ProduitMetier
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Dim id As Id = New Id(produit.Code_produit, produit.Code_user, produit.Code_region_user, CODE_PAYS_BASE, Location.ELEVEUR)
         ' The loaded breeder is passed as Nothing, so when a breeder code is set its name is
         ' always fetched through EleveurViewModel. A missing Regional or Transfert_manuel value
         ' counts as False.
         Dim techniciensProprietes As New TechniciensProprietes(GetEleveur(produit.Code_eleveur, produit.Code_user, produit.Code_region_user, Nothing),
                                                                produit.Regional.GetValueOrDefault(False),
                                                                New Obsolete(produit.Obsolete, produit.Date_archivage),
                                                                produit.Transfert_manuel.GetValueOrDefault(False),
                                                                produit.Affiche,
                                                                produit.Archivage_manuel)

         Dim MS As Single = (From source In listeNutrimentsBase Where source.Code_nutriment = Declarations.CodesNutriments.MS Select source.Valeur).FirstOrDefault
         Dim prix As Prix = New Prix(produit.Prix_kg, produit.Prix_ms, MS, produit.Nb_decimales)
         ' No loaded ingestibility is passed, so GetIngestibilite looks it up by code through
         ' IngestibiliteRepository whenever a code is set.
         Dim proprietesRation As New ProprietesRation(prix, GetIngestibilite(produit.Code_ingestibilite, Nothing), produit.Ingestibilite)

         ' Technician rows keep a last-use date, which goes in as the third DateProduit value.
         Dim dateProduit As DateProduit = New DateProduit(produit.Date_creation, produit.Date_modif, produit.Date_derniere_utilisation)
         Dim origine As ProduitSnapshot = Nothing
         If Not IsNothing(produit.Code_produit_orig) Then
            origine = RenvoieOrigine(produit.Code_produit_orig.GetValueOrDefault(), produit.Code_entite_orig.GetValueOrDefault(), produit.Origine)
         End If

         ' Unlike the regional build, the dosage (Posologie) and Base_cdc come from the row.
         Dim mineralCarte As MineralALaCarte = New MineralALaCarte(produit.Mini_incorporation,
                                                                   produit.Conseil_incorporation,
                                                                   produit.Contraint,
                                                                   produit.Mineral_carte_mp,
                                                                   produit.Posologie, produit.Base_cdc,
                                                                   produit.Nb_decimales,
                                                                   False, Not EstMineralDisponible(id, produit.Mineral_carte))

         ' The gamme is looked up by code through ParametresMineralRepository. The empilement and
         ' recipe codes are filled from the row instead of Nothing.
         Dim mineralProprietes As MineralProprietes = New MineralProprietes(mineralOptimisation:=produit.Mineral_carte,
                                                                            gammeMineral:=GetGammeMineral(produit.Code_gamme_mineral, Nothing),
                                                                            mineralALaCarte:=mineralCarte,
                                                                            codeBase:=produit.Code_evremex_base,
                                                                            codeFormule:=produit.Code_evremex_formule,
                                                                            codeProduitEmpilement:=produit.Code_produit_empliement, codeRecette:=produit.CodeRecette,
                                                                            listeTypesFourrage:=listeTypes,
                                                                            listeObjectifs:=listeObjectifs)

         ' Category and brand are fetched by code because no loaded objects are passed, and the
         ' Gescom code is Nothing.
         Dim produitProprietes As ProduitProprietes = New ProduitProprietes(New NomProduit(produit.Nom),
                                               GetCategorie(produit.Code_categorie, Nothing),
                                               GetMarque(produit.Code_marque, Nothing),
                                               produit.Code_formulation,
                                               Nothing)

         ' This call resolves to the Database.NutrimentProduit overload, whose default manager
         ' code is "T".
         Dim nutriments As List(Of NutrimentProduit) = ChargerListeNutrimentsDepuisBase(listeNutrimentsBase, Location.ELEVEUR)

         Return New ProduitMetier(id,
                                 techniciensProprietes,
                                 proprietesRation,
                                 dateProduit,
                                 origine,
                                 produitProprietes,
                                 mineralProprietes,
                                 nutriments,
                                 False)

      End Function

      ''' <summary>
      ''' Walks the catalogue nutrients in display order and, for each one, copies the value, Ms
      ''' flag and Gere_par of the first stored row with the same code. With no match, the entry
      ''' keeps a Nothing value, Ms False and Gere_par "T". Stored rows for codes outside the
      ''' catalogue are dropped, and a Nothing input gives an empty list. Example: catalogue codes
      ''' 1, 2, 3 with rows only for 1 and 3 give three entries, and the second has no value.
      ''' </summary>
      Friend Function ChargerListeNutrimentsDepuisBase(listeNutriments As List(Of Database.NutrimentProduit), location As Location) As List(Of NutrimentProduit)
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Dim listeNutrimentsAAfficher As List(Of Nutriment) = GetListeNutriments()

         Dim listeNutrimentsProduits = New List(Of NutrimentProduit)
         If Not IsNothing(listeNutriments) Then

            For Each nutrimentAAficher In listeNutrimentsAAfficher

               Dim valeur As Single? = Nothing
               Dim MS As Boolean = False
               Dim gere_par As String = "T"       'T pour Technicien

               ' This is a linear search per catalogue nutrient. Exit For keeps the first row when
               ' a code appears twice.
               For Each produitNutriment In listeNutriments
                  If produitNutriment.Code_nutriment = nutrimentAAficher.Code_nutriment Then
                     valeur = produitNutriment.Valeur
                     MS = produitNutriment.Ms
                     gere_par = produitNutriment.Gere_par
                     Exit For
                  End If
               Next produitNutriment

               Dim uniteMesure As String = nutrimentAAficher.Unite_mesureX.NomTraduction
               ' A unit code of 0 gets an empty unit text instead of the translated unit name.
               If nutrimentAAficher.Code_unite_mesure = 0 Then
                  uniteMesure = ""
               End If

               Dim newNutrimentProduit As NutrimentProduit = New NutrimentProduit(nutrimentAAficher.Code_nutriment, valeur, MS, gere_par, nutrimentAAficher.NomTraduction, uniteMesure, False, location)
               listeNutrimentsProduits.Add(newNutrimentProduit)

            Next nutrimentAAficher

         End If

         Return listeNutrimentsProduits

      End Function

      ''' <summary>
      ''' Same layout as the technician overload, but reads NutrimentProduitRegional rows. The only
      ''' difference is the default manager code "R" for catalogue nutrients with no stored row.
      ''' </summary>
      Friend Function ChargerListeNutrimentsDepuisBase(listeNutriments As List(Of NutrimentProduitRegional), location As Location) As List(Of NutrimentProduit)
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Dim listeNutrimentsAAfficher As List(Of Nutriment) = GetListeNutriments()

         Dim listeNutrimentsProduits = New List(Of NutrimentProduit)
         If Not IsNothing(listeNutriments) Then

            For Each nutrimentAAficher In listeNutrimentsAAfficher

               Dim valeur As Single? = Nothing
               Dim MS As Boolean = False
               Dim gere_par As String = "R"       'R pour Regional


               For Each produitNutriment In listeNutriments
                  If produitNutriment.Code_nutriment = nutrimentAAficher.Code_nutriment Then
                     valeur = produitNutriment.Valeur
                     MS = produitNutriment.Ms
                     gere_par = produitNutriment.Gere_par
                     Exit For
                  End If
               Next produitNutriment

               Dim uniteMesure As String = nutrimentAAficher.Unite_mesureX.NomTraduction
               If nutrimentAAficher.Code_unite_mesure = 0 Then
                  uniteMesure = ""
               End If

               Dim newNutrimentProduit As NutrimentProduit = New NutrimentProduit(nutrimentAAficher.Code_nutriment, valeur, MS, gere_par, nutrimentAAficher.NomTraduction, uniteMesure, False, location)
               listeNutrimentsProduits.Add(newNutrimentProduit)

            Next nutrimentAAficher

         End If

         Return listeNutrimentsProduits

      End Function



#End Region

#Region "Nouveau"
      ''' <summary>
      ''' Builds a blank product for the given id. An ELEVEUR id gets the local common breeder and
      ''' visible, non-archived technician settings; other locations get the default settings. The
      ''' product starts with dry matter 100 and 3 decimals, the current creation date, no card
      ''' mineral, an empty name and codes, and the default nutrient list.
      ''' </summary>
      Friend Function AjouterProduit(id As Id) As ProduitMetier
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Dim techniciensProprietes As TechniciensProprietes
         If id.Location = Location.ELEVEUR Then
            ' GetEleveurCommun returns Nothing when no common breeder exists locally, which leaves
            ' the new product without a breeder.
            techniciensProprietes = New TechniciensProprietes(Eleveur:=GetEleveurCommun(id),
                                                              Regional:=False,
                                                              obsolete:=New Obsolete(False, Nothing),
                                                              Transfert_manuel:=False,
                                                              affiche:=True,
                                                              archivage_manuel:=False)
         Else
            techniciensProprietes = New TechniciensProprietes
         End If

         Dim MS As Single = 100
         ' The 100 matches the value that AjouterNutrimentParDefaut sets for nutrient code 1.
         Dim prix As Prix = New Prix(Nothing, True, MS, 3)

         Dim proprietesRation As ProprietesRation =
            New ProprietesRation(prix:=prix,
                                 ingestibilite:=Nothing,
                                 ingestibiliteActive:=False)

         Dim dateProduit As DateProduit = New DateProduit(dateCreation:=Date.Now,
                                                   dateModification:=Nothing,
                                                   dateDerniereUtilisation:=Nothing)

         'Mineral
         Dim mineralDisponible As Boolean = Not EstMineralDisponible(id, False)

         Dim mineralALaCarte As MineralALaCarte =
            New MineralALaCarte(Nothing,
                                "",
                                False,
                                False,
                                Nothing,
                                False,
                                3,
                                False, mineralDisponible)
         Dim mineralProduit As MineralProprietes =
            New MineralProprietes(mineralOptimisation:=False,
                                  gammeMineral:=Nothing,
                                  mineralALaCarte:=mineralALaCarte,
                                  codeBase:=Nothing,
                                  codeFormule:=Nothing,
                                  codeProduitEmpilement:=Nothing, codeRecette:=Nothing,
                                  listeTypesFourrage:=Nothing,
                                  listeObjectifs:=Nothing)


         Dim produitProprietes As ProduitProprietes =
            New ProduitProprietes(Nom:=New NomProduit(""),
                                       Categorie:=Nothing,
                                       Marque:=GetMarque(0, Nothing),
                                       codeFormulation:="",
                                       codeGescom:="")

         Dim nutrimentsProduits As List(Of NutrimentProduit) = AjouterNutrimentParDefaut(id.Location)

         Dim ajout As Boolean = False
         Return New ProduitMetier(codeProduit:=id,
                                  techniciensProprietes:=techniciensProprietes,
                                  proprietesRation:=proprietesRation,
                                  datesProduit:=dateProduit,
                                  origine:=Nothing,
                                  produitProprietes:=produitProprietes, mineralProprietes:=mineralProduit,
                                  listeNutriments:=nutrimentsProduits,
                                  produitRation:=ajout)

      End Function

      ''' <summary>
      ''' Lists every catalogue nutrient in display order with no value, except code 1, which starts
      ''' at 100. Entries get an empty manager code and, unlike the loading overloads, keep the
      ''' translated unit name even for unit code 0.
      ''' </summary>
      Friend Function AjouterNutrimentParDefaut(location As Location) As List(Of NutrimentProduit)
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Dim listeNutrimentsAAfficher As List(Of Nutriment) = GetListeNutriments()

         Dim listeNutrimentsProduits = New List(Of NutrimentProduit)


         For Each nutriment In listeNutrimentsAAfficher

            Dim valeur As Single? = Nothing
            If nutriment.Code_nutriment = 1 Then
               valeur = 100
            End If

            Dim newNutrimentProduit = New NutrimentProduit(nutriment.Code_nutriment, valeur, False, "", nutriment.NomTraduction, nutriment.Unite_mesureX.NomTraduction, False, location)
            listeNutrimentsProduits.Add(newNutrimentProduit)

         Next nutriment

         Return listeNutrimentsProduits

      End Function

#End Region

#Region "Composition du produit"

      ''' <summary>
      ''' Maps the origin letter to a location and builds the origin id. "N" puts the entity code in
      ''' the country slot, "R" puts it in the region slot, "M" uses only base codes, and any other
      ''' letter falls to ELEVEUR with base codes. For example, "R" with entity 12 gives Id(code,
      ''' base technician, 12, base country, REGIONAL). The snapshot is then fetched from the
      ''' repository that ProduitService returns for that location.
      ''' </summary>
      Private Function RenvoieOrigine(codeProduit As Integer, codeEntite As Integer, type As String) As ProduitSnapshot
         If IsNothing(codeProduit) Then
            Return Nothing
         Else

            Dim id As Id

            Select Case type

               Case "N"

                  id = New Id(codeProduit, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, codeEntite, Location.NATIONAL)

               Case "R"

                  id = New Id(codeProduit, CODE_TECHNICIEN_BASE, codeEntite, CODE_PAYS_BASE, Location.REGIONAL)

               Case "M"

                  id = New Id(codeProduit, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, CODE_PAYS_BASE, Location.MONDIAL)

               Case Else

                  id = New Id(codeProduit, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, CODE_PAYS_BASE, Location.ELEVEUR)

            End Select

            'Le else va matcher lorsque gere_par = 'T'
            Dim repository As Repository.IProduitRepository = ProduitService.RenvoieRepository(id.Location)
            Return repository.GetProduitSnapshot(id)

         End If
      End Function

      ''' <summary>
      ''' Returns Nothing when no category code is set or no category is found. Otherwise it builds
      ''' the product category from the loaded or fetched row, including the ingestibility resolved
      ''' through GetIngestibilite.
      ''' </summary>
      Private Function GetCategorie(codeCategorie As Integer?, categorieBase As LansaTro.Categorie) As Categorie
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         If IsNothing(codeCategorie) Then
            Return Nothing
         Else

            If IsNothing(categorieBase) Then
               categorieBase = CategorieViewModel.GetElementByCode(codeCategorie)
            End If

            If Not IsNothing(categorieBase) Then

               Dim _ingestibilite As Ingestibilite = GetIngestibilite(categorieBase.Code_ingestibilite, categorieBase.IngestibiliteX)
               Dim categorieProduit As Categorie = New Categorie(codeCategorie, categorieBase.NomTraduction, categorieBase.Ingestibilite, _ingestibilite)

               Return categorieProduit

            Else
               Return Nothing
            End If

         End If
      End Function

      ''' <summary>
      ''' Returns Nothing when the code is missing or no ingestibility exists for it. A loaded
      ''' navigation object is preferred over the repository lookup.
      ''' </summary>
      Private Function GetIngestibilite(codeIngestibilite As Integer?, ingestibiliteBase As LansaTro.Ingestibilite) As Ingestibilite
         If Not IsNothing(codeIngestibilite) Then
            If IsNothing(ingestibiliteBase) Then
               ingestibiliteBase = IngestibiliteRepository.GetElementByCode(codeIngestibilite)
            End If

            If Not IsNothing(ingestibiliteBase) Then
               Dim ingestibilite As Ingestibilite = New Ingestibilite(codeIngestibilite, ingestibiliteBase.NomTraduction, ingestibiliteBase.Valeur)
               Return ingestibilite
            End If
         End If
         Return Nothing
      End Function

      ''' <summary>
      ''' A set brand code always yields an ElementMondial, with an empty name when no brand row is
      ''' found. Only a missing code yields Nothing.
      ''' </summary>
      Private Function GetMarque(codeMarque As Integer?, marqueBase As Marque) As ElementMondial
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         If IsNothing(codeMarque) Then
            Return Nothing
         Else
            Dim nom As String = ""
            If IsNothing(marqueBase) Then marqueBase = MarqueRepository.GetElementByCode(codeMarque)
            If Not IsNothing(marqueBase) Then
               nom = marqueBase.Nom
            End If
            Return New ElementMondial(codeMarque.GetValueOrDefault(0), nom)
         End If
      End Function

      ''' <summary>
      ''' Follows the same rule as GetMarque, using the translated gamme name from
      ''' ParametresMineralRepository.
      ''' </summary>
      Private Function GetGammeMineral(codeGamme As Integer?, gammeBase As GammeMineral) As ElementMondial
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         If IsNothing(codeGamme) Then
            Return Nothing
         Else
            Dim nom As String = ""
            If IsNothing(gammeBase) Then gammeBase = Repository.ParametresMineralRepository.GetGammeMineralByCode(codeGamme)
            If Not IsNothing(gammeBase) Then
               nom = gammeBase.NomTraduction
            End If
            Return New ElementMondial(codeGamme.GetValueOrDefault(0), nom)
         End If
      End Function

      ''' <summary>
      ''' The view model lookup passes -1 for both extra arguments. In the returned ElementUser, a
      ''' missing user defaults to the base technician and a missing region to the base region.
      ''' </summary>
      Private Function GetEleveur(codeEleveur As Integer?, codeUser As Integer?, codeRegion As Integer?, eleveurBase As Eleveur) As ElementUser
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         If IsNothing(codeEleveur) Then
            Return Nothing
         Else
            Dim nom As String = ""
            If IsNothing(eleveurBase) Then eleveurBase = EleveurViewModel.GetElementByCode(codeEleveur, -1, -1)
            If Not IsNothing(eleveurBase) Then
               nom = eleveurBase.Nom_exploitation
            End If
            Return New ElementUser(codeEleveur.GetValueOrDefault(0), codeUser.GetValueOrDefault(CODE_TECHNICIEN_BASE), codeRegion.GetValueOrDefault(CODE_REGION_BASE), nom)
         End If
      End Function

      ''' <summary>
      ''' Returns Nothing when the repository finds no common breeder for the id.
      ''' </summary>
      Private Function GetEleveurCommun(id As Id) As ElementUser
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
         Dim eleveur As Eleveur = EleveurRepository.GetEleveurCommunLocal(id)

         If IsNothing(eleveur) Then
            Return Nothing
         Else
            Return New ElementUser(eleveur.Code_eleveur, eleveur.Code_user, eleveur.Code_region_user, eleveur.Nom_exploitation)
         End If
      End Function

      Private Function RenvoieNomProduitOrigine() As String
         Return Nothing
      End Function

      ''' <summary>
      ''' Uses the same letter mapping as RenvoieOrigine: "N", "M" and "R", with any other value
      ''' giving ELEVEUR.
      ''' </summary>
      Private Function GetLocationOrigine(Origine As String) As Location
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Select Case Origine
            Case "N"
               Return Location.NATIONAL
            Case "M"
               Return Location.MONDIAL
            Case "R"
               Return Location.REGIONAL
            Case Else
               Return Location.ELEVEUR
         End Select
      End Function

#End Region

#Region "Nutriments"

      ''' <summary>
      ''' Sorting by Ordre_affichage sets the entry order of every nutrient list this builder
      ''' produces.
      ''' </summary>
      Private Function GetListeNutriments() As List(Of Nutriment)
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Dim listeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElements()
         Return listeNutriments.OrderBy(Function(x) x.Ordre_affichage).ToList
      End Function

#End Region

#Region "Mineral"

      ''' <summary>
      ''' Utilisé pour la création de produit : contrôles les droits d'ajout d'un mineral
      ''' </summary>
      ''' <param name="id"></param>
      Private Function EstMineralDisponible(id As Id, mineralCarte As Boolean) As Boolean
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         ' Anything that is not a card mineral is available. For a card mineral, only a REGIONAL
         ' product whose formula CDCRegionalModel reports as used is unavailable.
         If mineralCarte = False Then
            Return True
         End If

         If id.Location = Location.REGIONAL Then
            'Si la formule du produit régional a été utilisé, il existe matière produit pour ce produit
            If CDCRegionalModel.EstMineralUtilise(id.CodeElement, id.CodeRegion) Then
               Return False
            Else
               Return True
            End If
         Else
            Return True
         End If

      End Function

#End Region

#Region "Produit métier vers Snapshot"

      ''' <summary>
      ''' Builds a snapshot from a technician row, with an ELEVEUR id taken from the row's user and
      ''' region. A Nothing row gives Nothing, and a missing Regional counts as False.
      ''' </summary>
      Public Shared Function DbContextToSnapshot(dbContext As Database.Produit) As ProduitSnapshot
         If Not IsNothing(dbContext) Then

            Dim id As Id = New Id(dbContext.Code_produit, dbContext.Code_user, dbContext.Code_region_user, CODE_PAYS_BASE, Location.ELEVEUR)
            Return New ProduitSnapshot(id, dbContext.Nom, dbContext.Regional.GetValueOrDefault(), dbContext.Obsolete, dbContext.Mineral_carte, dbContext.CodeRecette)

         End If
         Return Nothing
      End Function

      ''' <summary>
      ''' Converts each row through the single-row overload and keeps the input order. A Nothing
      ''' list returns Nothing rather than an empty list.
      ''' </summary>
      Public Shared Function DbContextToSnapshot(dbcontext As List(Of Database.Produit)) As List(Of ProduitSnapshot)
         If Not IsNothing(dbcontext) Then
            Dim listeSnapshot As New List(Of ProduitSnapshot)
            For Each produit As Database.Produit In dbcontext
               listeSnapshot.Add(DbContextToSnapshot(produit))
            Next
            Return listeSnapshot
         End If
         Return Nothing
      End Function

#End Region

   End Class

End Namespace
