' Reads and deletes Evremex recipe data through Baseminenix LINQ queries, using shared methods
' with no instance state. Most lookups keep only rows of CODE_TECHNICIEN_BASE and
' CODE_REGION_BASE. ChargerListeAllEvremexes, ProduitsEvremexPresents and NutrimentModuleRegional
' apply no such filter, and GetElementByCode and GetElementParamByCode take the user and region as
' arguments. The read methods catch errors and return a fallback (False, Nothing or an empty
' list), so callers cannot tell a failure from an empty result, while SupprimerRecette rethrows.
' Every method except SupprimerRecette first logs its own name through Logger.EcritFunctionName.
Imports System.Reflection
Imports LansaTro.Evremex.DAO

''' <summary>
''' Every query opens its own Baseminenix context in a Using block, so entities returned here are
''' no longer attached to a live context.
''' </summary>
Public Class EvremexRepository


    '''<summary>
    ''' Test si au moins un produit Evremex est présents
    ''' </summary>
    Friend Shared Function ProduitsEvremexPresents() As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim count As Integer
            Using baseDB As New Baseminenix
                ' Counts products that are flagged Mineral_carte and not obsolete; the Count is
                ' translated into the query, so no product rows are loaded.
                count = (From source In baseDB.Produit
                        Where source.Mineral_carte = True And source.Obsolete = False).Count
            End Using
            ' Any count of one or more gives True, and only zero gives False.
            If count = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' The error is logged and passed to EnvoieLog, then False is returned, which is the
            ' same answer as when no product matches.
            Call GestionApplication.EcritLog(ex.Message)
            Call GestionApplication.EnvoieLog(True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Charge dans la base la liste de toutes les recettes de evremex
    ''' </summary>
    Friend Shared Function ChargerListeAllEvremexes() As List(Of EvremexRecetteParametres)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim result As List(Of EvremexRecetteParametres)
            Using baseDB As New Baseminenix
                ' No user or region filter is applied, so rows of every technician and region come
                ' back; ToList runs the query before the context is disposed.
                result = (From source In baseDB.EvremexRecetteParametres).ToList
            End Using
            Return result

        Catch ex As Exception
            Call GestionApplication.EcritLog(ex.Message)
            Call GestionApplication.EnvoieLog(True, False)
            ' Failure yields an empty list rather than Nothing, so callers can iterate the result
            ' without a null check.
            Return New List(Of EvremexRecetteParametres)
        End Try
    End Function

    ''' <summary>
    ''' Charge dans la base la recette de evremex de la ration
    ''' </summary>
    Friend Shared Function ChargerEvremex(ration As Ration) As EvremexRecetteParametres
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' A ration with no recipe code yields Nothing without opening a context; a Nothing
            ' ration raises an exception that the Catch turns into Nothing as well.
            If IsNothing(ration.Code_evremex_recette_parametres) Then Return Nothing
            Dim recette As EvremexRecetteParametres
            Using baseDB As New Baseminenix
                ' SingleOrDefault gives Nothing when no base row matches and throws when several
                ' do; that throw lands in the Catch, which also returns Nothing.
                recette = (From source In baseDB.EvremexRecetteParametres
                            Where source.Code_evremex_recette_parametres = ration.Code_evremex_recette_parametres _
                            And source.Code_user = CODE_TECHNICIEN_BASE _
                            And source.Code_region_user = CODE_REGION_BASE).SingleOrDefault
            End Using
            Return recette

        Catch ex As Exception
            Call GestionApplication.EcritLog(ex.Message)
            Call GestionApplication.EnvoieLog(True, False)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetListeElements() As List(Of EvremexRecette)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using baseDB As New Baseminenix
                ' Returning from inside Using works because ToList materialises the rows before
                ' the context is disposed.
                Return (From source In baseDB.EvremexRecette
                        Where source.Code_user = CODE_TECHNICIEN_BASE _
                        And source.Code_region_user = CODE_REGION_BASE
                        Select source).ToList
            End Using

        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Unlike ChargerListeAllEvremexes, failure here returns Nothing rather than an empty
            ' list, so callers must check for Nothing.
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetElementByCode(code_evremex_recette As Integer, code_user As Integer, code_region_user As Integer) As EvremexRecette
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim element As EvremexRecette
            Using baseDB As New Baseminenix
                ' The row is keyed by the triple of code, user and region, so the same recipe code
                ' can exist for other users or regions; a duplicated triple makes SingleOrDefault
                ' throw and the method return Nothing.
                element = (From source In baseDB.EvremexRecette
                        Where source.Code_evremex_recette = code_evremex_recette _
                        And source.Code_user = code_user _
                        And source.Code_region_user = code_region_user
                        Select source).SingleOrDefault
            End Using
            Return element

        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function


    Friend Shared Function GetListeProduits() As List(Of EvremexRecetteParametres)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using baseDB As New Baseminenix
                ' Only base parameter rows with Affiche_produit set are returned, so hidden
                ' products are left out.
                Return (From source In baseDB.EvremexRecetteParametres
                        Where source.Code_user = CODE_TECHNICIEN_BASE _
                        And source.Code_region_user = CODE_REGION_BASE _
                        And source.Affiche_produit
                        Select source).ToList
            End Using

        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetElementParamByCode(code_evremex_recette_parametres As Integer, code_user As Integer, code_region_user As Integer) As EvremexRecetteParametres
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim element As EvremexRecetteParametres
            Using baseDB As New Baseminenix
                ' The lookup mirrors GetElementByCode, but on the parameter table and its
                ' Code_evremex_recette_parametres key.
                element = (From source In baseDB.EvremexRecetteParametres
                        Where source.Code_evremex_recette_parametres = code_evremex_recette_parametres _
                        And source.Code_user = code_user _
                        And source.Code_region_user = code_region_user
                        Select source).SingleOrDefault
            End Using
            Return element

        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Friend Shared Function NutrimentModuleRegional(code_nutriment As Integer) As List(Of NutrimentModuleRegional)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim element As List(Of NutrimentModuleRegional)
            Using baseDB As New Baseminenix
                ' Returns every regional row of the given nutrient, with no user or region
                ' restriction; an unknown code gives an empty list.
                element = (From source In baseDB.NutrimentModuleRegional
                        Where source.Code_nutriment = code_nutriment
                        Select source).ToList

            End Using
            Return element

        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of NutrimentModuleRegional)
        End Try
    End Function


    ''' <summary>
    ''' Vérifie si la recette EVREMEX est unique, ou si d'autres raisons existent à sa présence
    ''' </summary>
    Public Shared Function IsBaseEvremexUnique(ByVal recette As EvremexRecetteParametres) As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Using baseDB As New Baseminenix
                'compte les recettes qui ont le même code EVREMEX
                If (From source In baseDB.EvremexRecette
                    Where source.Code_evremex_recette = recette.Code_evremex_recette _
                        And source.Code_user = CODE_TECHNICIEN_BASE _
                        And source.Code_region_user = CODE_REGION_BASE).Count > 1 Then Return True Else Return False
            End Using

        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            'annule le "delete" lancé plus tôt, et la reconnexion de certains objets dans la grille DG_produit
            Call GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Shared Sub SupprimerRecette(recette As EvremexRecetteParametres)
        Try
            Using basedb As New Baseminenix
                ' The recipe row is found by the parameter object's Code_evremex_recette, and the
                ' parameter row below by its own Code_evremex_recette_parametres; both searches
                ' are limited to the base technician and region.
                Dim recette_parametre = (From source In basedb.EvremexRecette
                    Where source.Code_evremex_recette = recette.Code_evremex_recette _
                        And source.Code_user = CODE_TECHNICIEN_BASE _
                        And source.Code_region_user = CODE_REGION_BASE
                    Select source).SingleOrDefault

                ' A missing row is skipped, so a recipe that is already partly removed does not
                ' cause a failure.
                If Not IsNothing(recette_parametre) Then basedb.EvremexRecette.DeleteOnSubmit(recette_parametre)

                Dim recette_produit = (From source In basedb.EvremexRecetteParametres
                    Where source.Code_evremex_recette_parametres = recette.Code_evremex_recette_parametres _
                        And source.Code_user = CODE_TECHNICIEN_BASE _
                        And source.Code_region_user = CODE_REGION_BASE
                    Select source).SingleOrDefault

                If Not IsNothing(recette_produit) Then basedb.EvremexRecetteParametres.DeleteOnSubmit(recette_produit)

                ' Both deletions go out in one SubmitChanges call, which LINQ to SQL wraps in a
                ' transaction when none is open, so either both rows are removed or neither is.
                basedb.SubmitChanges()
            End Using
        Catch ex As Exception
            ' Failures are logged and then rethrown, so the caller knows the recipe still exists.
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw
        End Try
    End Sub

End Class
