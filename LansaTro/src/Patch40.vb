Imports System.Data.SqlServerCe
Imports System.Reflection.MethodBase

''' <summary>
''' Permet la récupération des produits dont l'éleveur est à null mais qui sont communs (pas de vraiment) et pas archivé
''' </summary>
''' <remarks></remarks>
Public Class Patch40
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 40
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des produits sans éleveur (même pas 'COMMUN')"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Only null breeder codes change, to 0, the same value Patch37 writes; rows that
            ' already have a code keep it, so running again changes nothing.
            myBaseConnector.LanceRequete("UPDATE produit set code_eleveur = 0 where code_eleveur is null")

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, GetCurrentMethod())
            Return False
        End Try

    End Function

End Class
