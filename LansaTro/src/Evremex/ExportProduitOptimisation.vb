Imports LansaTro.Produits.Model
Imports LansaTro.Evremex.DAO

Namespace Evremex
Namespace Model
''' <summary>
''' Subclasses implement ExtraireCDC; this base builds the text lines.
''' </summary>
Public MustInherit Class ExportProduitOptimisation

    Friend produit As ICompatibiliteProduit
    Friend fileExcel As String
    Friend cdcACalculer As EvremexRecetteParametres
    ''' <summary>
    ''' REP_TEMP is read when the instance is created.
    ''' </summary>
    Friend destinationPath As String = REP_TEMP & "Optimisation/"
    Friend destinationFileName As String

    ''' <summary>
    ''' récupère les infos nécessaires
    ''' </summary>
    ''' <param name="codeParam">paramètre facultatif permettant de jouer sur l'affichage des CDC, valable sur certains produits et sur du evremex</param>
    ''' <returns>retourne le chemin du fichier excel créé lors de cette opération ou une chaine de caractères vides si erreur</returns>
    Public MustOverride Function ExtraireCDC(produit As ICompatibiliteProduit, Optional cdcACalculer As EvremexRecetteParametres = Nothing, Optional ouverture As Boolean = True, Optional codeParam As Integer = 0) As String


    ''' <summary>
    ''' récupère les données d'un produit utile pour des procédures d'optimisation
    ''' </summary>
    ''' <param name="produitCompose">un produit composé</param>
    Friend Function ExtraireProduit(produitCompose As ICompatibiliteProduit, cdc As EvremexRecetteParametres, Optional ouverture As Boolean = True) As List(Of String)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'COMMENTAIRES DE LECTURE DU TABLEAU TRANSMIS

        '1. La 1ère ligne correspond au code produit
        '2. La seconde ligne correspond au nombre de CDC : N= 1
        '3. Ensuite les lignes correspondent aux valeurs des nutriments:
        'a. La 1ère colonne correspond au nom des pôles (formules de calcul)
        'b. La 2ème colonne correspond au nom des nutriments
        'c. La 3ème colonne correspond aux valeurs
        'd. Donc la 1ère ligne nous donne le Code produit
        'e. La 2ème ligne nous donne le type des données reçues : N=1 (nature CDC )

        Dim nbCDC = 1

        ' Output order: code and name, "N : 1", code and CDC name, "D : count", then one line per
        ' nutrient.
        Dim lignes As New List(Of String)
        Dim listeParametresNutriment = NutrimentRepository.GetElementsFormulation()
        lignes.Add(produitCompose.CodeProduit & vbTab & produitCompose.Nom)
        lignes.Add("N : " & nbCDC)

        ' Nutrients are loaded only when the list is Nothing, and they are stored on the product
        ' for later calls. An empty list is kept as is and gives "D : 0".
        If IsNothing(produitCompose.ListeNutrimentsCompatible) Then
            Dim listeNutriments = NutrimentProduitRepository.GetListeElementsProduit(produitCompose.CodeProduit, produitCompose.CodeUser, produitCompose.CodeRegion)
            produitCompose.ListeNutrimentsCompatible = New List(Of ICompatibiliteNutriment)
            For Each nutriment In listeNutriments
                produitCompose.ListeNutrimentsCompatible.Add(nutriment)
            Next
        End If

        lignes.Add(produitCompose.CodeProduit & vbTab & cdc.Nom)
        lignes.AddRange(ExtraireNutriments(produitCompose.ListeNutrimentsCompatible, listeParametresNutriment))
        Return lignes
    End Function


    ''' <summary>
    ''' The first pass attaches parameters and counts exportable nutrients, so the "D :" count
    ''' always equals the number of nutrient lines written after it.
    ''' </summary>
    Private Function ExtraireNutriments(listeNutriments As List(Of ICompatibiliteNutriment), listeParametresNutriment As List(Of ParametresNutriment)) As IEnumerable(Of String)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim lignes As New List(Of String)
        Dim nb = 0
        For Each nutriment In listeNutriments
            For Each param In listeParametresNutriment
                ' The first parameter with a matching code wins. A nutrient with no match keeps
                ' any parameter it already had.
                If param.Code_nutriment = nutriment.CodeNutriment Then
                    CObj(nutriment).ParametreNutriment = param
                    Exit For
                End If
            Next

            ' Nutrients without a parameter or a formulation code are neither counted nor written.
            If Not IsNothing(CObj(nutriment).ParametreNutriment) AndAlso Not IsNothing(CObj(nutriment).ParametreNutriment.Code_formulation) Then
                nb += 1
            End If
        Next
        lignes.Add("D : " & nb)
        For Each nutriment In listeNutriments
            If Not IsNothing(CObj(nutriment).ParametreNutriment) AndAlso Not IsNothing(CObj(nutriment).ParametreNutriment.Code_formulation) Then
                Dim valeurNut = ReglesDArrondiOptimisation.ArrondiValeurNutriment(nutriment.Valeur)
                lignes.Add(CObj(nutriment).ParametreNutriment.Code_formulation & vbTab & nutriment.NomNutriment & vbTab & valeurNut)
            End If
        Next

        Return lignes
    End Function

End Class
End Namespace
End Namespace
