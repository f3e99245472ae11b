Public Class RepositoryProduitTypeFourrage
    Implements IRepositoryTypesFourrage

    Private nomTable As String = "PRODUIT_TYPE_FOURRAGE"

    ''' <summary>
    ''' Créer dans la DB pour un type de fourrage donné l'ensemble des groupes de produit associés.
    ''' </summary>
    ''' <param name="source">Le type de fourrage pour lequel créer les associations avec les groupes de produit.
    '''                      Doit implémenter l'interface ITypeFourrage</param>
    Public Sub Create(ByVal source As Object) Implements IRepositoryTypesFourrage.Create
        ' Both column lists are set on the builder before the cast, and Create then writes source
        ' into nomTable with them.
        Dim repository As Repository = CType(New RepositoryBuilder().SetListeInt(GetListeInt).SetListeByte(GetListeByte), Repository)
        repository.Create(nomTable, source)
    End Sub

    ''' <summary>
    ''' Retourne la liste des noms de colonne dans nomTable nommant des colonnes de type Integer
    ''' </summary>
    Private Function GetListeInt() As String()
        ' Union removes duplicates and keeps key columns first, so a name listed as both key and
        ' non-key appears only once.
        Dim union = GetListeIntKey.Union(GetListeIntNonKey)
        Return union.ToArray
    End Function

    ''' <summary>
    ''' Retourne la liste des noms de colonne dans nomTable nommant des colonnes de type Byte
    ''' </summary>
    Private Function GetListeByte() As String()
        Return {"Statut"}
    End Function

    ''' <summary>
    ''' Retourne la liste des noms de colonne dans nomTable nommant des colonnes clées primaire de type Integer
    ''' </summary>
    Private Function GetListeIntKey() As String()
        Return {"Code_type_fourrage", "Code_produit", "Code_user", "Code_region_user"}
    End Function

    ''' <summary>
    ''' Retourne la liste des noms de colonne dans nomTable nommant des colonnes en plus des primary Key de type Integer
    ''' </summary>
    Private Function GetListeIntNonKey() As String()
        ' Empty for now, so GetListeInt returns only the four key columns.
        Return {}
    End Function


End Class
