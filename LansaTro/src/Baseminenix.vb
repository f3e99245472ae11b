''' <summary>
''' LINQ to SQL context over the same database file, for the mineral tables it maps.
''' </summary>
Public Class Baseminenix
    Inherits DataContext

    ''' <summary>
    ''' LINQ to SQL fills each public Table(Of T) field of a derived context when it is built, so
    ''' these need no assignment.
    ''' </summary>
    Public CalculComplementation As Table(Of CalculComplementation)
    Public EvremexCDC As Table(Of EvremexCDC)
    Public EvremexConditionnementRegional As Table(Of EvremexConditionnementRegional)
    Public EvremexPresentationRegional As Table(Of EvremexPresentationRegional)
    Public EvremexRecette As Table(Of EvremexRecette)
    Public EvremexRecetteParametres As Table(Of EvremexRecetteParametres)
    Public EvremexTonnageRegional As Table(Of EvremexTonnageRegional)
    Public EvremexZoneRegional As Table(Of EvremexZoneRegional)
    Public GammeMineral As Table(Of GammeMineral)
    Public Marque As Table(Of Marque)
    Public NutrimentApplicationJALVELIO As Table(Of NutrimentApplicationJALVELIO)
    Public NutrimentCategorie As Table(Of NutrimentCategorie)
    Public NutrimentModuleRegional As Table(Of NutrimentModuleRegional)
    Public ObjectifMineral As Table(Of ObjectifMineral)
    Public Param As Table(Of Param)
    Public Presentation As Table(Of Presentation)
    Public Produit As Table(Of Produit)
    Public TypeFourrage As Table(Of TypeFourrage)

    ''' <summary>
    ''' Opens the default file, REPERTOIRE_BASE and NOM_BASE joined by a backslash, through the path
    ''' constructor below.
    ''' </summary>
    Public Sub New()
        Me.New(REPERTOIRE_BASE & "\" & NOM_BASE)
    End Sub

    Public Sub New(ByVal database As String)
        ' Text containing "=" is used as a complete connection string; anything else is read as a
        ' file path, so "C:\x.sdf" becomes "Data Source=C:\x.sdf".
        MyBase.New(New System.Data.SqlServerCe.SqlCeConnection(If(database.Contains("="), database, "Data Source=" & database)))
    End Sub

End Class
