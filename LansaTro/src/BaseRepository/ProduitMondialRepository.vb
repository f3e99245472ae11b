Imports LansaTro.BaseRepository
Imports System.Linq.Expressions

Namespace BaseRepository
Public Class ProduitMondialRepository
    ''' <summary>
    ''' obsolete = True includes obsolete products in the result; it never limits the list to
    ''' obsolete ones.
    ''' </summary>
    Public Shared Function GetListeElements(obsolete As Boolean, Optional toutesLesMarques As Boolean = False) As List(Of ProduitMondial)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            'la liste complete si obsolete est true , sinon ceux qui ne sont pas obsoletes (venant de la marque par défaut ou pas)
            If toutesLesMarques Then

                If obsolete Then
                    'On renvoie tout
                    Return (From prod In db.ProduitMondial
                            Select prod).OrderBy(Function(prod) prod.Nom).ToList
                Else
                    'On ne renvoie que les produits non obsoletes
                    Return (From prod As ProduitMondial In db.ProduitMondial
                             Where Not prod.Obsolete
                             Select prod).OrderBy(Function(prod) prod.Nom).ToList
                End If
            Else
                ' Products count as the default brand when Code_marque is CODE_MARQUE_DEFAUT, 0 or
                ' empty.
                If obsolete Then
                    'On renvoie tout
                    Return (From prod In db.ProduitMondial
                            Select prod
                            Where prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0 Or prod.Code_marque Is Nothing).OrderBy(Function(prod) prod.Nom).ToList
                Else



                    'On ne renvoie que les produits non obsoletes
                    Return (From prod As ProduitMondial In db.ProduitMondial
                             Where Not prod.Obsolete And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0 Or prod.Code_marque Is Nothing)
                             Select prod).OrderBy(Function(prod) prod.Nom).ToList
                End If
            End If


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' Failure returns Nothing instead of a list, and every branch sorts by Nom.
            Return Nothing
        End Try
    End Function



End Class
End Namespace
