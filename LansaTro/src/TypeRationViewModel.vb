' Reads ration types from Declarations.db in three ways: all of them, those linked to a production
' through TypeRationProduction, or one by its code. Each method logs its entry. Failures are
' logged and return Nothing, and the lists end up sorted by NomTraduction.
Imports LansaTro.CustomObservableCollection
Imports System.Data.SqlServerCe

Imports System.Reflection

Public Class TypeRationViewModel
    ''' <summary>
    ''' Retourne la liste des élements.
    ''' </summary>
    Public Shared Function GetListeElements() As List(Of TypeRation)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' The query sorts by Nom, then the list is re-sorted in memory by NomTraduction after
            ' ToList. Stable sorting keeps Nom as the tie-breaker.
            Dim listeTypeRation As List(Of TypeRation) = (From source In Declarations.db.TypeRation
                                       Order By source.Nom).ToList().OrderBy(Function(x) x.NomTraduction).ToList()
            Return listeTypeRation
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Retourne les élements liés à la production
    ''' </summary>
    ''' <param name="codeProduction">Code du type de production</param>
    ''' <returns>Liste des types de ration de la production</returns>
    Public Shared Function GetListeElementsByProduction(codeProduction As Integer) As List(Of TypeRation)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' Unlike the phase query, no application code filter applies here. A ration type
            ' linked to this production by several TypeRationProduction rows is returned once per
            ' row.
            Dim listeTypeRation = (From trp In Declarations.db.TypeRationProduction
                                   From tr In Declarations.db.TypeRation
                                    Where trp.Code_production = codeProduction And trp.Code_type_ration = tr.Code_type_ration
                                    Select tr).OrderBy(Function(tr) tr.Nom).ToList()

            Return listeTypeRation.OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Retourne le détail du type de ration par son Code_type_ration.
    ''' </summary>
    Public Shared Function GetElementByCode(codeElement As Integer) As TypeRation
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
        ' Returns Nothing both when the code is absent and, through the Catch, when
        ' SingleOrDefault throws on several matches.
        Dim element As TypeRation = (From source As TypeRation In Declarations.db.TypeRation Where source.Code_type_ration = codeElement).SingleOrDefault
        Return element
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
        Return Nothing
    End Function
End Class
