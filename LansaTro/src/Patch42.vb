' Merges products whose names match once trimmed and uppercased, within the same Code_user and
' Code_region_user. Products are scanned in load order. The first of each group is kept and, if
' needed, normalized to its trimmed uppercase name through the data context. Each later member is
' renamed by a direct SQL update, using a name from ProduitViewModel.NewNomProduit. Both changes
' set Statut to 2, and the context changes are submitted before any direct update runs.
Imports System.Data.SqlClient
Public Class Patch42
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer

        Return 42

    End Function

    Public Overrides Function GetNomPatch() As String

        Return "Correction des noms des produits"

    End Function


    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Dim colProduits As List(Of Produit) = (From p In db.Produit Select p).ToList
            Dim colProduitsSansDoublon As New List(Of Produit)
            Dim colDoublonsExistants As New List(Of Produit)
            Dim colDoublonsAAjouter As New List(Of Produit)

            For Each produit As Produit In colProduits
                Dim doublon As Boolean = False
                For Each prodSans As Produit In colProduitsSansDoublon
                    ' Each product is compared with every product already kept. For example, '
                    ' pain' followed by 'PAIN' for the same user and region: the first is kept and
                    ' becomes 'PAIN', and the second is treated as a duplicate.
                    If Trim(UCase(prodSans.Nom)) = Trim(UCase(produit.Nom)) AndAlso prodSans.Code_user = produit.Code_user AndAlso produit.Code_region_user = prodSans.Code_region_user Then
                        doublon = True
                        Exit For
                    End If
                Next
                If doublon = False Then
                    If Trim(UCase(produit.Nom)) <> produit.Nom Then
                        colDoublonsAAjouter.Add(produit)
                    End If
                    colProduitsSansDoublon.Add(produit)
                Else
                    colDoublonsExistants.Add(produit)
                End If
            Next
            For Each produit In colDoublonsAAjouter
                produit.Nom = UCase(Trim(produit.Nom))
                produit.Statut = 2
            Next
            db.SubmitChanges()

            For Each produit In colDoublonsExistants
                Dim Newnom As String = ProduitViewModel.NewNomProduit(produit.Nom, produit.Code_user, CInt(produit.Code_region))
                If Newnom <> "" Then
                    ' Single quotes are doubled so names with an apostrophe stay inside the SQL
                    ' literal. An empty new name leaves the duplicate untouched.
                    Dim SQLint As String = "UPDATE PRODUIT set Nom = '" & Replace(Newnom, "'", "''")
                    SQLint = SQLint & "', Statut = 2"
                    SQLint = SQLint & " where Code_produit = " & produit.Code_produit & " and Code_region_user = " & produit.Code_region_user
                    SQLint = SQLint & " and Code_user = " & produit.Code_user
                    myBaseConnector.LanceRequete(SQLint)
                End If
            Next

            Return True
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

End Class
