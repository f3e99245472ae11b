Namespace Evremex.Repository
''' <summary>
''' Reads the packaging options of regional module 8 for region CODE_REGION_BASE. Every failure is
''' logged and turned into Nothing, so callers must check for Nothing before use.
''' </summary>
Public Class ConditionnementRegionalRepository
    Implements IConditionnementRepository

    ''' <summary>
    '''     Renvoie la liste des conditionnements du module Regional en fonction d'un état affiché dans la base de donnée.
    ''' </summary>
    ''' <returns>Retourne une liste de conditionnement si ils sont différents de null, sinon retourne Null</returns>
    Public Function GetListeConditionnement() As List(Of Model.Conditionnement) Implements IConditionnementRepository.GetListeConditionnement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim list As List(Of EvremexConditionnementRegional)

            Using dbContext As New EvremexDataContext
                ' Only displayed rows are returned. The list is sorted by Nom again in memory
                ' after loading, so the final order is by Nom whatever order the database returns.
                list = _
                    (From source In dbContext.EvremexConditionnementRegional Where source.Affiche And source.Code_module_regional = 8 And source.Code_region = CODE_REGION_BASE Select source Order By source.Nom).ToList().OrderBy(Function(x) x.Nom).ToList()
            End Using
            Return DbContextToModel(list)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Nothing here means the read failed. An empty list means no displayed packaging
            ' matched.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''     Renvoie le conditionnement du module Regional à partir du Code_conditionnement spécifié.
    ''' </summary>
    ''' <param name="codeConditionnement"></param>
    ''' <returns>Retourne le conditionnement si il est différent de null, sinon retourne Null</returns>
    Public Function GetConditionnementByCode(codeConditionnement As Integer) As Model.Conditionnement Implements IConditionnementRepository.GetConditionnementByCode
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim conditionnement As EvremexConditionnementRegional
    
            Using dbContext As New EvremexDataContext
                ' This lookup has no Affiche filter, so a hidden packaging is still found by its
                ' code. SingleOrDefault gives Nothing when no row matches and throws when several
                ' match, which the catch also turns into Nothing.
                conditionnement = _
                (From source In dbContext.EvremexConditionnementRegional Where source.Code_module_regional = 8 And source.Code_evremex_conditionnement_regional = codeConditionnement And source.Code_region = CODE_REGION_BASE Select source).SingleOrDefault()
    
            End Using
    
            ' A missing row passes Nothing to the mapper, which returns Nothing.
            Return DbContextToModel(conditionnement)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

#Region "Transformation"
    ''' <summary>
    '''     Procéde à la transformation d'un objet EvremexConditionnementRegional en objet Conditionnement.
    ''' </summary>
    ''' <param name="dbContext"></param>
    ''' <returns>Retourne un objet Conditionnement si il est différent de null, sinon retourne null</returns>
    Private Function DbContextToModel(dbContext As EvremexConditionnementRegional) As Model.Conditionnement
        ' Only these five fields reach the model. Any other column stays in the database entity.
        If Not IsNothing(dbContext) Then
            Return New Model.Conditionnement With {
            .Code = dbContext.Code_evremex_conditionnement_regional,
            .Nom = dbContext.Nom,
            .NomImpression = dbContext.Nom_impression,
            .Affiche = dbContext.Affiche,
            .Volume = dbContext.Volume
            }
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    '''     Procéde à la transformation d'une liste de EvremexConditionnementRegional en liste de Conditionnement.
    ''' </summary>
    ''' <param name="dbcontext"></param>
    ''' <returns>Retourne une liste de conditionnement si ils sont différent de null, sinon retourne null</returns>
    Private Function DbContextToModel(dbcontext As List(Of EvremexConditionnementRegional)) As List(Of Model.Conditionnement)
        If Not IsNothing(dbcontext) Then
            Dim listConditionnement As List(Of Model.Conditionnement) = New List(Of Model.Conditionnement)
            For Each conditionnement As EvremexConditionnementRegional In dbcontext
                listConditionnement.Add(DbContextToModel(conditionnement))
            Next
            Return listConditionnement
        Else
            Return Nothing
        End If
    End Function
#End Region
    
End Class
End Namespace
