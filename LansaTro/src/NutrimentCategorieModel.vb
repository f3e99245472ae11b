''' <summary>
''' Loads nutrients, categories and nutrient-category links from their repositories at construction
''' and attaches to each category the list of nutrient codes linked to it, so lookups by category
''' code read those lists instead of scanning the links. Construction stops early, leaving the later
''' steps undone, when the category list or the link list comes back as Nothing.
''' </summary>
Public Class NutrimentCategorieModel
    Private _listeNutriements As List(Of Nutriment)
    Public Property ListeNutriements() As List(Of Nutriment)
        Get
            Return _listeNutriements
        End Get
        Set(ByVal value As List(Of Nutriment))
            _listeNutriements = value
        End Set
    End Property

    Private _listeNutriementsCategorie As List(Of NutrimentCategorie)
    Public Property ListeNutriementsCategorie() As List(Of NutrimentCategorie)
        Get
            Return _listeNutriementsCategorie
        End Get
        Set(ByVal value As List(Of NutrimentCategorie))
            _listeNutriementsCategorie = value
        End Set
    End Property

    Private _listeCategories As List(Of Categorie)
    Public Property ListeCategories() As List(Of Categorie)
        Get
            Return _listeCategories
        End Get
        Set(ByVal value As List(Of Categorie))
            _listeCategories = value
        End Set
    End Property

    Public Sub New()
        ChargerListeCategories()

        ChargerListeNutriments()

        ChargerListeNutrimentsCategorie()

        If IsNothing(ListeCategories) Then Exit Sub
        For Each cat As Categorie In ListeCategories
            ' Each category gets a fresh empty list before the links are applied, so codes never
            ' pile up from an earlier load.
            cat.ListeNutriementsCategorie = New List(Of Integer)
        Next

        If IsNothing(ListeNutriementsCategorie) Then Exit Sub

        ' Each link adds its nutrient code to the first category with the same code; links without
        ' a matching category are dropped and repeated links add the code twice, e.g. links
        ' (1,5),(1,5),(9,7) give category 1 the list [5,5] when no category 9 exists.
        For Each nc As NutrimentCategorie In ListeNutriementsCategorie
            For Each cat As Categorie In ListeCategories
                If cat.Code_categorie = nc.Code_categorie Then
                    cat.ListeNutriementsCategorie.Add(nc.Code_nutriment)
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The Charger methods only replace the fields: reloading the links after construction does not
    ''' rebuild the per-category code lists.
    ''' </summary>
    Public Sub ChargerListeNutriments()
        _listeNutriements = NutrimentRepository.GetListeElements()
    End Sub

    Public Sub ChargerListeNutrimentsCategorie()
        _listeNutriementsCategorie = NutrimentCategorieRepository.GetListeElements()
    End Sub

    Public Sub ChargerListeCategories()
        _listeCategories = CategorieRepository.GetListeElements(False)
    End Sub

    Public Function GetListeNutrimentsByCodeCategorie(ByVal codeCategorie As Integer) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim result As List(Of Integer) = New List(Of Integer)
        For Each cat As Categorie In ListeCategories
            If cat.Code_categorie = codeCategorie Then
                ' The category's own list is returned, not a copy, so changes made by the caller
                ' show up in the category; an unknown code yields a new empty list.
                result = cat.ListeNutriementsCategorie
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Expects ListeCategories to be loaded, as the loop reads it directly.
    ''' </summary>
    Public Function GetListeNutrimentsByCodesCategories(ByVal listeCodesCategorie As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim result As List(Of Integer) = New List(Of Integer)
        For Each cat As Categorie In ListeCategories
            ' Codes of every requested category are gathered, e.g. categories 1 with [5,7] and 2
            ' with [7,9], asked for [1,2], give [5,7,7,9] here.
            If listeCodesCategorie.Contains(cat.Code_categorie) Then
                result.AddRange(cat.ListeNutriementsCategorie)
            End If
        Next

        ' Distinct keeps the first occurrence of each code in order, so the example becomes
        ' [5,7,9].
        Return result.Distinct.ToList
    End Function
End Class
