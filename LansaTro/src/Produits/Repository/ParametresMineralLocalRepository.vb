' Loads three reference lists (mineral ranges, mineral objectives and fodder types) and turns each
' row into an ElementMondial that pairs the row's code with its translated name. Each method opens
' its own Baseminenix context inside a Using block, reads the whole table and sorts it by
' translated name. Any exception is logged and the method returns an empty list, so callers never
' see the error. The methods share no state and can be called in any order.
Option Strict On
Imports System.Data.Odbc
Imports System.Reflection
Imports System.Data.Linq.SqlClient
Namespace Produits.Repository
Public Class ParametresMineralLocalRepository
#Region "OPÉRATIONS"
    ''' <summary>
    '''   Charge la liste des gammes des mineraux
    ''' </summary>
    ''' <returns>Liste</returns>
    Public Shared Function ChargerListeGammesMineraux() As List(Of ElementMondial)
        ' Logs entry into the method before any data access.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using dtx As New Baseminenix
                ' The query sorts by Nom and ToList loads it into memory. The in-memory OrderBy on
                ' NomTraduction then sets the final order. OrderBy is stable, so two rows with the
                ' same NomTraduction stay in Nom order.
                Dim lisGammeMineral As List(Of GammeMineral) = ( _
                                From ngamme In dtx.GammeMineral Order By ngamme.Nom Select ngamme).ToList.OrderBy(Function(x) x.NomTraduction).ToList
                Dim listeDeRetour As New List(Of ElementMondial)
                For Each mineral As GammeMineral In lisGammeMineral
                    ' Only the code and the translated name are kept. The original Nom is dropped.
                    Dim nouvelElement As New ElementMondial(mineral.Code_gamme_mineral, mineral.NomTraduction)
                    listeDeRetour.Add(nouvelElement)
                Next
                ' The list is already fully loaded, so leaving the Using block and disposing the
                ' context does not affect it.
                Return listeDeRetour
            End Using

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        ' This is reached only after a logged failure. An empty result therefore means either an
        ' empty table or an error.
        Return New List(Of ElementMondial)
    End Function
    ''' <summary>
    '''   Charge la liste des objectifs des mineraux
    ''' </summary>
    ''' <returns>Liste</returns>
    Public Shared Function ChargerListeObjectifs() As List(Of ElementMondial)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using dtx As New Baseminenix
                Dim lisObjectif As List(Of ObjectifMineral) = ( _
                                From ngamme In dtx.ObjectifMineral Order By ngamme.Nom Select ngamme).ToList.OrderBy(Function(x) x.NomTraduction).ToList
                Dim listeDeRetour As New List(Of ElementMondial)
                For Each mineral As ObjectifMineral In lisObjectif
                    Dim nouvelElement As New ElementMondial(mineral.Code_objectif_mineral, mineral.NomTraduction)
                    listeDeRetour.Add(nouvelElement)
                Next
                Return listeDeRetour
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return New List(Of ElementMondial)
    End Function
    ''' <summary>
    '''   Charge la liste des types de fourrage
    ''' </summary>
    ''' <returns>Liste</returns>
    Public Shared Function ChargerListeTypesFourrages() As List(Of ElementMondial)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using dtx As New Baseminenix
                Dim lisFourrage As List(Of TypeFourrage) = ( _
                                From ngamme In dtx.TypeFourrage Order By ngamme.Nom Select ngamme).ToList.OrderBy(Function(x) x.NomTraduction).ToList
                Dim listeDeRetour As New List(Of ElementMondial)
                For Each type As TypeFourrage In lisFourrage
                    ' Fodder types map Code_type_fourrage to the element's code.
                    Dim nouvelElement As New ElementMondial(type.Code_type_fourrage, type.NomTraduction)
                    listeDeRetour.Add(nouvelElement)
                Next
                Return listeDeRetour
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return New List(Of ElementMondial)
    End Function
#End Region
End Class
End Namespace
