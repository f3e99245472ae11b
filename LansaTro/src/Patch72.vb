''' <summary>
''' Patch 72 recursively deletes the update folders left on disk: for the production and test update
''' types, the folder each ITypeMAJ names under REP_APPLI, then Fichiers_maj_test and Fichiers_maj
''' under REP_TEMP. Each folder is deleted only if it exists. An exception stops the remaining
''' deletions, is logged, and returns False.
''' </summary>
Public Class Patch72

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 72
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage des fichiers de MAJ"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Dim repMaj As String
            For Each typeMaj As ITypeMAJ In {New TypeMAJProduction, New TypeMAJTest}
                repMaj = REP_APPLI & "\" & typeMaj.RenvoieNomDossier
                If IO.Directory.Exists(repMaj) Then
                    IO.Directory.Delete(repMaj, True)
                End If
            Next
            repMaj = REP_TEMP & "\Fichiers_maj_test"
            If IO.Directory.Exists(repMaj) Then
                IO.Directory.Delete(repMaj, True)
            End If
            repMaj = REP_TEMP & "\Fichiers_maj"
            If IO.Directory.Exists(repMaj) Then
                IO.Directory.Delete(repMaj, True)
            End If

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try


    End Function
End Class
