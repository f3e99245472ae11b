Imports System.Data.Linq.SqlClient
Imports System.Reflection.MethodBase
Public Class RoadBookRepository

    ''' <summary>
    ''' Supprime tous les éléments d'une région
    ''' </summary>
    Public Shared Sub SupprimerElementsRegion(codeRegion As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Rows are loaded so DeleteAllOnSubmit can mark them; with zero rows SubmitChanges has
            ' nothing to send.
            Dim listeElementsParents As List(Of ProduitEoliaRegion) =
                (From source In db.ProduitEoliaRegion
                 Where source.Code_region = codeRegion
                 Select source).ToList

            db.ProduitEoliaRegion.DeleteAllOnSubmit(listeElementsParents)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' The context is shared, so the failed deletes are dropped here, or the next
            ' SubmitChanges would retry them. The exception is then passed on to the caller.
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Supprime tous les éléments d'une région
    ''' </summary>
    Public Shared Sub SupprimerElementsEtapeRegion(codeRegion As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Same pattern for the region's crop-step entries; ProduitEoliaRegion rows are left
            ' alone.
            Dim listeElementsParents As List(Of ProduitEoliaEtapeITK) =
                (From source In db.ProduitEoliaEtapeITK
                 Where source.Code_region = codeRegion
                 Select source).ToList

            db.ProduitEoliaEtapeITK.DeleteAllOnSubmit(listeElementsParents)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try

    End Sub


End Class
