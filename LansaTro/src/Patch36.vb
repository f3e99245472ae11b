''' <summary>
''' Restores archived products whose creation or modification date is a placeholder far in the past.
''' Dates older than thirty years are first reset to today. Obsolete products whose creation date is
''' now today, or whose archive date is older than thirty years, are then unarchived one by one. The
''' date updates must run first, because the selection relies on the reset creation date.
''' </summary>
Public Class Patch36
    Inherits PatchCommun

    Public Sub New()

    End Sub

    Public Overrides Function GetNumeroPatch() As Integer
        Return 36
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des produits archivés (date création 01/01/1900)"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try

            ' The threshold is today minus thirty years, so a placeholder such as the 1900 date in
            ' the patch name falls below it and is replaced by today.
            Dim requete As String = "UPDATE PRODUIT set Date_creation = '" & Format(Date.Now, "yyyy/MM/dd") & "', statut = 2 where Date_creation < '"
            requete = requete & Format(Date.Now.AddYears(-30), "yyyyMMdd") & "'"
            myBaseConnector.LanceRequete(requete)

            requete = "UPDATE PRODUIT set Date_modif = '" & Format(Date.Now, "yyyy/MM/dd") & "',statut = 2 where Date_modif < '"
            requete = requete & Format(Date.Now.AddYears(-30), "yyyyMMdd") & "'"
            myBaseConnector.LanceRequete(requete)

            ' Matching Date_creation against today picks up exactly the rows reset by the first
            ' update, plus any that already carried today's date.
            Dim liste As String = "Select Code_produit, Code_user, Code_region_user, Nom from PRODUIT where Obsolete = 1 and (Date_creation = '" & Format(Date.Now, "yyyy/MM/dd") & "'"
            liste = liste & " or Date_archivage < '" & Format(Date.Now.AddYears(-30), "yyyyMMdd") & "')"
            If liste <> "" Then
                Dim listeProduit = myBaseConnector.GetAllLignes(liste)
                For Each unProduit In listeProduit
                    ' Each product has its own Try, so a failed unarchive is silently skipped and
                    ' the loop continues.
                    Try
                        ' Val turns the column text into numbers and yields 0 for non-numeric
                        ' values.
                        ProduitViewModel.DesarchiverProduitSQL(unProduit.Item("Nom"), Val(unProduit.Item("Code_produit")), Val(unProduit.Item("Code_user")), Val(unProduit.Item("Code_region_user")))
                    Catch
                    End Try
                Next
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function

End Class
