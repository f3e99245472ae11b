Imports System.Data.Linq.SqlClient

Public Class EvremexBaseReferenceViewModel

    ''' <summary>
    ''' Builds one row per distinct nutrient of the formula and sorts the rows by the regional
    ''' display order.
    ''' </summary>
    Public Shared Function GetListeElements() As List(Of EvremexBaseReference)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim listeBasesComplete As New List(Of EvremexBaseReference)


        ' The formula read here is fixed to code 1.
        Dim codeFormule = 1

        'récupération de tous les nutriments utilisés, et de leur position dans la liste de base
        Dim listePositionsUtilises As List(Of Integer) = (From source In db.EvremexFormuleNutriment Where source.Code_evremex_formule = codeFormule Select source.Code_nutriment).Distinct().ToList()


        'récupération des valeurs de la formule
        Dim ListeValeursFormule As List(Of EvremexFormuleNutriment) = (From source In db.EvremexFormuleNutriment Where source.Code_evremex_formule = codeFormule Select source).ToList()

        'récupération des bases
        Dim ListeBases As List(Of EvremexBase) = (EvremexRecetteViewModel.GetListeBase())

        ' Each row receives exactly ListeBases.Count values in base order. This keeps value i
        ' aligned with ListeBases(i) across all rows.
        For Each codeNutriment As Integer In listePositionsUtilises

            ' Nutriment utilisé, on l'ajoute à la liste 
            Dim baseRef As New EvremexBaseReference()
            baseRef.Code_nutriment = codeNutriment
            baseRef.Valeurs = New List(Of System.Nullable(Of Single)) 'pour bien initier la liste de valeurs
            baseRef.NutrimentX = NutrimentRepository.GetElementByCode(codeNutriment)
            ' SingleOrDefault gives Nothing when no row matches and throws when several rows
            ' match.
            baseRef.NutrimentModuleRegionalX = (From source In db.NutrimentModuleRegional Where source.Code_nutriment = codeNutriment And source.Code_module_regional = 1 Select source).SingleOrDefault()

            ' Ajout des valeurs à chaque ligne de la recette
            For i As Integer = 0 To ListeBases.Count - 1

                ' valeurs d'entrées :
                ' nutriment utilisé / id formule / id utilisations
                Dim valeur = (From source In ListeValeursFormule Where source.Code_evremex_base = ListeBases(i).Code_evremex_base And source.Code_nutriment = codeNutriment Select source).SingleOrDefault()

                ' si rien trouvé, c'est que la formule n'utilise pas le nutriment sur cette ligne (utilisation) => pas de valeur
                If IsNothing(valeur) Then
                    ' A placeholder is added instead of skipping the base, so the later values
                    ' keep their positions.
                    baseRef.Valeurs.Add(Nothing)
                Else
                    ' on ajoute la valeur 
                    baseRef.Valeurs.Add(valeur.Valeur)
                End If

            Next

            ' et on rajoute la ligne à la liste 
            listeBasesComplete.Add(baseRef)
        Next

        ' trier la liste et la renvoyer 
        listeBasesComplete = listeBasesComplete.OrderBy(Function(x) x.NutrimentModuleRegionalX Is Nothing).ThenBy(Function(x) If(x.NutrimentModuleRegionalX Is Nothing, Nothing, x.NutrimentModuleRegionalX.Ordre_affichage)).ToList()
        Return listeBasesComplete

    End Function


End Class
