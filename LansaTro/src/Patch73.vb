Public Class Patch73

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 73
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage des fichiers des produits"
    End Function

    ''' <summary>
    ''' Removes the product packages PrepareEnvoieProduit leaves in REP_TEMP and the folder
    ''' RecupererProduit unpacks into, as Patch72 does for the update files.
    ''' </summary>
    Public Overrides Function AppliquerPatch() As Boolean
        Try
            If Not IO.Directory.Exists(REP_TEMP) Then Return True
            For Each fichier As String In IO.Directory.GetFiles(REP_TEMP, "Produit~*.zip")
                IO.File.Delete(fichier)
            Next
            If IO.Directory.Exists(REP_TEMP & "recuperation") Then
                IO.Directory.Delete(REP_TEMP & "recuperation", True)
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

End Class
