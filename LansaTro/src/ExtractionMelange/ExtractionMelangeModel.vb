' Builds a new blend product from the products used in the current ration step, using nutrient
' values and prices computed from the selected components. The constructor loads the categories
' and a deduplicated, name-sorted product list with every product preselected.
' ChargerListeNutriments must run before SetCategorie, the print path or the save path, because
' they all loop over _listeNutriments, which stays Nothing until then. SetNom and SetCategorie
' supply the name and category that ValiderCreation checks. ValiderProduit then either creates a
' new product or replaces one with the same name, writes its nutrient rows, and discards pending
' database changes on failure.
Namespace ExtractionMelangeVue
Public Class ExtractionMelangeModel

 
    Private _rationEnCours As Ration
    Private _nom As String
    Private _listeCategories As List(Of Categorie)
    Private _listeProduits As List(Of ProduitCalcul)
    ''' <summary>
    ''' Filled only by ChargerListeNutriments; CreerProduit copies this MS price into both stored
    ''' price fields.
    ''' </summary>
    Private _prixMS As Nullable(Of Single)
    Private _PrixMB As Nullable(Of Single)
    Private _listeNutriments As List(Of NutrimentCalcul)
    ''' <summary>
    ''' Stays Nothing until SetCategorie receives a code; ValiderCreation refuses to continue while
    ''' it is Nothing, and CreerProduit relies on that check when it reads .Value.
    ''' </summary>
    Private _codeCategorie As System.Nullable(Of Integer) = Nothing

    Public ReadOnly Property ListeCategories As List(Of Categorie)
        Get
            Return _listeCategories
        End Get
    End Property

    Public ReadOnly Property ListeProduits As List(Of ProduitCalcul)
        Get
            Return _listeProduits
        End Get
    End Property

    Public ReadOnly Property ListeNutriments As List(Of NutrimentCalcul)
        Get
            Return Me._listeNutriments
        End Get
    End Property

    ''' <summary>
    ''' Both lists are loaded here, but the nutrient list and prices are not, so callers must call
    ''' ChargerListeNutriments before anything that reads them.
    ''' </summary>
    Public Sub New(ByVal rationSource As Ration)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _rationEnCours = rationSource
        ChargerListes()

    End Sub

    Private Sub ChargerListes()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ChargerListeCategories()
        ChargerListeProduits()

    End Sub

    Private Sub ChargerListeCategories()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _listeCategories = CategorieRepository.GetListeElements(True)

    End Sub

    ''' <summary>
    ''' Keeps only the first entry for each Code_produit: with cumulated entries of codes 5, 7 and
    ''' 5, the list holds the first 5 and the 7. If anything fails, the list becomes empty, so
    ''' ValiderCreation then rejects the blend for having fewer than two components.
    ''' </summary>
    Private Sub ChargerListeProduits()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try


            Dim listeCodes As New List(Of Integer)

            _listeProduits = New List(Of ProduitCalcul)

            For Each itemProduit In _rationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee

                If listeCodes.Contains(itemProduit.Code_produit) = False Then
                    _listeProduits.Add(itemProduit)
                    listeCodes.Add(itemProduit.Code_produit)
                End If

            Next

            _listeProduits = New List(Of ProduitCalcul)(From p In _listeProduits Order By p.Nom)

            ' Every component starts selected, so a first nutrient extraction covers all of them.
            For Each produit In _listeProduits
                produit.Etat.EstSelectionne = True
            Next

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

            _listeProduits = New List(Of ProduitCalcul)
        End Try


    End Sub

    ''' <summary>
    ''' Only selected products feed the extraction. If it throws, the error is logged without a
    ''' message, and any of the three fields not yet assigned keep their previous values.
    ''' </summary>
    Friend Sub ChargerListeNutriments()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try

            Dim listeProduitsSelectione = (From item In _listeProduits Where item.Etat.EstSelectionne).ToList

            Dim extraction = New ExtractionNutriments(listeProduitsSelectione, _rationEnCours.ListeNutrimentsEnCours, _rationEnCours.Code_calcul)

            _listeNutriments = extraction.RenvoieListeNutriments
            _prixMS = extraction.RenvoiePrixMS
            _PrixMB = extraction.RenvoiePrixMB

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

        End Try

    End Sub

    ''' <summary>
    ''' With no code, every nutrient is shown and the stored category is left unchanged.
    ''' </summary>
    Friend Sub SetCategorie(Optional ByVal codeCategorie As Integer? = Nothing)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If Not IsNothing(codeCategorie) Then


            Dim listeNutElev = NutrimentCategorieRepository.GetListeElementsByCategorie(codeCategorie.Value, False)

            Dim ListeNutrimentsProduit = (From source In listeNutElev Select source.Code_nutriment).ToList

            If Not IsNothing(ListeNutrimentsProduit) Then

                For Each n As NutrimentCalcul In _listeNutriments


                    ' Category 0 shows every nutrient; any other category shows only nutrients
                    ' linked to it. For example, if category 2 links nutrients 1 and 4, nutrient 4
                    ' is Visible and nutrient 9 is Collapsed.
                    Dim v = If(codeCategorie = 0, True, False)
                    v = If(ListeNutrimentsProduit.Contains(n.Code_nutriment), True, v)

                    If v = True Then
                        n.Etat.Visible = Windows.Visibility.Visible

                    Else
                        n.Etat.Visible = Windows.Visibility.Collapsed
                    End If

                Next

            Else
                For Each n As NutrimentCalcul In _listeNutriments
                    n.Etat.Visible = Windows.Visibility.Collapsed

                Next
            End If

            ' The category is stored only when a code is given, and this stored value is what
            ' ValiderCreation and CreerProduit use.
            _codeCategorie = codeCategorie
        Else
            For Each n As NutrimentCalcul In _listeNutriments
                n.Etat.Visible = Windows.Visibility.Visible
            Next
        End If


    End Sub

    ''' <summary>
    ''' A new product draws a fresh code from GestionDonnees.NewCode. Replacement reloads the
    ''' existing product by its code and clears its origin codes. Both paths then get the same
    ''' origin, category, date, price and ingestibility settings.
    ''' </summary>
    Private Function CreerProduit(remplace As Boolean, codeExistant As String) As Produit

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim p As Produit = New Produit

        Try

            If remplace = False Then
                p = New Produit
                p.Nom = _nom
                p.CodeUser = CODE_TECHNICIEN_BASE
                p.CodeRegion = CODE_REGION_BASE
                p.Code_eleveur = _rationEnCours.Code_eleveur
                p.CodeProduit = GestionDonnees.NewCode("PRODUIT")
                p.Code_technicien = CODE_TECHNICIEN_BASE
                p.Date_creation = Date.Now
                p.Code_region = CODE_REGION_BASE
                p.Code_calcul = _rationEnCours.Code_calcul
                p.Code_marque = 0
                p.Statut = StatutEnregistrement.Ajoute
            Else

                p = ProduitViewModel.GetElementByCode(CInt(codeExistant), -1, -1)
                p.Code_calcul = _rationEnCours.Code_calcul
                p.Code_region = CODE_REGION_BASE
                p.Code_produit_orig = Nothing
                p.Code_entite_orig = Nothing
                p.Statut = StatutEnregistrement.AModifier
            End If

            p.Origine = "ME"
            ' This throws if no category was set; callers run ValiderCreation first to prevent
            ' that.
            p.Code_categorie = _codeCategorie.Value
            p.Date_modif = Date.Now
            p.Prix_kg = Val(_prixMS)
            p.Prix_affichage = Val(_prixMS)
            p.PrixMs = True
            p.Code_ingestibilite = 3

        Catch ex As Exception
            Throw
        End Try

        Return p
    End Function

    ''' <summary>
    ''' Builds one row for every nutrient in _listeNutriments, including ones hidden by
    ''' SetCategorie, because visibility is not checked. Each row is keyed to the product's
    ''' CodeProduit.
    ''' </summary>
    Private Function CreerListeNutriments(produitEnCours As Produit) As List(Of NutrimentProduit)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim listenutriments = New List(Of NutrimentProduit)

        For Each n In _listeNutriments
            Dim np As New NutrimentProduit
            np.Code_nutriment = n.Code_nutriment
            np.Code_produit = produitEnCours.CodeProduit
            np.Code_user = CODE_TECHNICIEN_BASE
            np.Code_region_user = CODE_REGION_BASE
            ' Categories 3, 4, 5 and 10 store Valeur flagged Ms; every other category stores
            ' ValeurMB. For example, category 4 takes n.Valeur, and category 7 takes n.ValeurMB.
            Select Case produitEnCours.Code_categorie
                Case 3, 4, 5, 10
                    np.Valeur = n.Valeur
                    np.Ms = True
                Case Else
                    np.Valeur = n.ValeurMB
                    np.Ms = False
            End Select

            np.Statut = StatutEnregistrement.Ajoute

            listenutriments.Add(np)
        Next

        Return listenutriments

    End Function

    Friend Sub SetNom(ByVal nom As String)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _nom = nom
    End Sub

    ''' <summary>
    ''' Nothing is saved unless ValiderCreation passes; a name clash leads either to replacement or
    ''' to an exit.
    ''' </summary>
    Friend Sub ValiderProduit()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim remplace As Boolean = False


        If ValiderCreation() Then
            ' Looks up an existing product code for the normalized name; an empty string means no
            ' product has that name.
            Dim codeExistant As String = GestionDonnees.RenvoieCode(_nom, "PRODUIT", "", "", False, True)

            If codeExistant <> "" Then

                Dim produitExistant As Produit = ProduitViewModel.GetElementByCode(Integer.Parse(codeExistant), -1, -1)


                If Not IsNothing(produitExistant) Then
                    ' A regional product with the same name cannot be replaced, so the process
                    ' stops here.
                    If produitExistant.Regional Then
                        MsgBox(GestionTraduction.Traduire("Impossible de continuer !"))
                        Exit Sub
                    End If
                End If


                ' Declining replacement ends the process, because the name is already taken.
                If MsgBox(GestionTraduction.Traduire("Ce produit existe déja, voulez-vous le remplacer ?"), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then
                    remplace = True
                Else
                    MsgBox(GestionTraduction.Traduire("Vous ne pouvez donner ce nom à votre mélange car c'est un nom réservé par un produit éleveur issu d'un produit client !"))
                    Exit Sub
                End If
            End If
            EnregistrerModifications(remplace, codeExistant)
        End If

    End Sub

    ''' <summary>
    ''' CreerProduit runs before the confirmation prompt, so a declined creation has already drawn a
    ''' new code. The product is saved before its nutrient rows, which carry its code.
    ''' </summary>
    Private Sub EnregistrerModifications(remplace As Boolean, codeExistant As String)
        Dim monProduit As Produit

        Try
            monProduit = CreerProduit(remplace, codeExistant)
            If remplace = False Then
                If MsgBox(_nom & " : " & GestionTraduction.Traduire("Le produit va être créé, voulez-vous continuer ?"), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If

            If remplace = True Then

                ProduitRepository.ModifierProduit(monProduit)
            Else

                ProduitRepository.AjouterProduit(monProduit)
            End If

            Dim listeNutriments = CreerListeNutriments(monProduit)
            NutrimentProduitRepository.SauvegarderNutrimentsLocal(listeNutriments, monProduit)


            Try

                ' Updates the usage date of each selected component. If this fails, pending
                ' inserts, deletes and updates are discarded and no success message is shown.
                For Each produit In _listeProduits
                    If produit.Etat.EstSelectionne Then
                        ProduitRepository.MettreAJourDateUtilisation(produit.ProduitX)
                    End If
                Next
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

                GestionBase.DiscardInsertsAndDeletes()
                GestionBase.DiscardUpdates()
                Exit Sub

            End Try

            If remplace Then
                MsgBox(GestionTraduction.Traduire("Produit mis à jour !"))

            Else
                MsgBox(GestionTraduction.Traduire("Produit créé !"))


            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

            ' Any earlier failure, including one in CreerProduit or a repository call, rolls back
            ' pending changes the same way.
            GestionBase.DiscardInsertsAndDeletes()
            GestionBase.DiscardUpdates()
        End Try
    End Sub

    ''' <summary>
    ''' Prints the product sheet of the blend as it would be created, without storing it.
    ''' </summary>
    Friend Sub ImprimerProduitMelange()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Uses the same checks as saving, so printing also needs a name, a category and at least
        ' two selected components.
        If Not ValiderCreation() Then Exit Sub

        Dim produitMelange As Produit
        Try
            ' The product is built as a new one, so a fresh code is still drawn through NewCode
            ' even though nothing is stored.
            produitMelange = CreerProduit(False, "")
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Exit Sub
        End Try
        Dim listeCompo As List(Of NutrimentProduit) = CreerListeNutriments(produitMelange)
        For Each ligne In listeCompo
            ' Attaches the Nutriment entity matching each row's code for the printed sheet; a code
            ' with no match leaves NutrimentX as Nothing.
            ligne.NutrimentX = (From source In db.Nutriment Where source.Code_nutriment = ligne.Code_nutriment Select source).SingleOrDefault()
        Next

        Impression.ImprimeFicheProduit(produitMelange, produitMelange.CodeProduit, Declarations.Location.ELEVEUR, listeCompo)

    End Sub

    ''' <summary>
    ''' Rewrites _nom in place, passing it through TraitementChaines.SansAccents, upper-casing it
    ''' and trimming it, so the name lookup and the saved product both use this normalized form.
    ''' </summary>
    Private Function ValiderCreation() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _nom = Trim(UCase(TraitementChaines.SansAccents(_nom)))

        If _nom = "" Then
            MsgBox(GestionTraduction.Traduire("Vous devez indiquer le nom de ce produit !"))
            Return False
        End If

        If IsNothing(_codeCategorie) = True Then
            MsgBox(GestionTraduction.Traduire("Vous devez indiquer la catégorie de ce produit !"))
            Return False
        End If

        Dim nbProduitsChoisis = 0
        For Each p In _listeProduits
            If p.Etat.EstSelectionne Then
                nbProduitsChoisis = nbProduitsChoisis + 1
            End If
        Next
        ' A blend needs at least two selected components; one selected product is rejected.
        If nbProduitsChoisis < 2 Then
            MsgBox(GestionTraduction.Traduire("Vous devez sélectionner au moins deux composants pour créer un produit !"))
            Return False
        End If

        Return True

    End Function

    Public Function GetPrixMB() As String
        Return FormatPrix(_PrixMB)
    End Function

    Public Function GetPrixMS() As String
        Return FormatPrix(_prixMS)
    End Function

    ''' <summary>
    ''' Formats with three decimals in the current culture, so 1.5 becomes "1.500" or "1,500", and
    ''' 1234.5678 becomes "1234.568". A missing price returns the literal "0.000".
    ''' </summary>
    Private Function FormatPrix(prix As Nullable(Of Single)) As String

        If Not IsNothing(prix) Then
            Return Format(prix, "##0.000")
        Else
            Return "0.000"
        End If

    End Function

End Class
End Namespace
