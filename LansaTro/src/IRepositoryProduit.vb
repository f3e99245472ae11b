''' <summary>
''' Product tables of one level (farmer, regional, national, worldwide). The two optional codes
''' name the owner where the level has one.
''' </summary>
Public Interface IRepositoryProduit
    Sub Create(ByVal source As Object)
    Sub Save(ByVal source As Object)
    Function GetListeString() As String()
    Function GetById(ByVal id As Integer) As ProduitCommun
    Function GetCodeByName(ByVal nom As String) As Integer
    Sub SupprimerNutriments(ByVal id As Integer, ByVal origine As Boolean)
    Function GetListeNutriments(ByVal codeProduit As Integer, Optional ByVal codeEntite1 As Integer = 0, Optional ByVal codeEntite2 As Integer = 0) As List(Of NutrimentProduitCommun)
    Sub SupprimerObjectifs(ByVal id As Integer)
    Sub SupprimerTypesFourrage(ByVal id As Integer)
    Function GetListeObjectifs(ByVal codeProduit As Integer, Optional ByVal codeEntite1 As Integer = 0, Optional ByVal codeEntite2 As Integer = 0) As List(Of Integer)
    Function GetListeTypesFourrage(ByVal codeProduit As Integer, Optional ByVal codeEntite1 As Integer = 0, Optional ByVal codeEntite2 As Integer = 0) As List(Of Integer)
End Interface
