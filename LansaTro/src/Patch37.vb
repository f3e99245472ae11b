' Repairs products whose name is another product's name plus "1", acting only when more than 30
' such pairs exist. Two parallel queries pair each suffixed row with its base-named partner. The
' partner's origin and regional fields are copied onto the suffixed row by direct SQL. The
' partners are then marked non-regional, saved and passed to ProduitViewModel.SupprimerProduit.
' Products whose code is absent from the list that call returns are renamed, and a last pass
' renames non-regional names ending in "1" above the same threshold.
Imports System.Data.SqlServerCe
Imports System.Reflection.MethodBase

''' <summary>
''' Permet la récupération des produits avec un 1 au bout du nom
''' </summary>
''' <remarks></remarks>
Public Class Patch37
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 37
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des produits (avec des 1 au bout du nom)"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try


            ' Self-join on name: for a base product "Blé" and a product "Blé1", source is "Blé1"
            ' and source1 is "Blé". This list keeps the suffixed side, and a name with several
            ' matches yields one entry per combination.
            Dim lstProdud As List(Of Produit) = (From source In db.Produit
                                                 Join source1 In db.Produit
                                                     On source.Nom Equals String.Concat(source1.Nom, "1")
                                                 Order By source.Code_produit, source.Code_user, source.Code_region_user, source1.Code_produit, source1.Code_user, source1.Code_region_user
                                                 Select source).ToList()

            ' Same join and same ordering keys as above, but selecting the base-named side, so
            ' item i here is the partner of item i in lstProdud.
            Dim lstProdud_ver2 As List(Of Produit) = (From source In db.Produit
                                                 Join source1 In db.Produit
                                                     On source.Nom Equals String.Concat(source1.Nom, "1")
                                                 Order By source.Code_produit, source.Code_user, source.Code_region_user, source1.Code_produit, source1.Code_user, source1.Code_region_user
                                                 Select source1).ToList()
            ' With 30 pairs or fewer this whole block is skipped, but the second rename pass below
            ' is still evaluated.
            If (lstProdud.Count > 30) Then

                For i = 0 To lstProdud.Count - 1
                    ' The suffixed row, found by its three key columns, takes its partner's origin
                    ' codes (or SQL null), its origin text with single quotes doubled, and its
                    ' Regional flag written as 1 or 0. Code_eleveur is set to 0.
                    Dim requete As String = "UPDATE PRODUIT set Code_produit_orig = "
                    If (Not IsNothing(lstProdud_ver2.Item(i).Code_produit_orig)) Then
                        requete &= lstProdud_ver2.Item(i).Code_produit_orig
                    Else
                        requete &= "null"
                    End If
                    requete &= ", Code_entite_orig = "
                    If (Not IsNothing(lstProdud_ver2.Item(i).Code_entite_orig)) Then
                        requete &= lstProdud_ver2.Item(i).Code_entite_orig
                    Else
                        requete &= "null"
                    End If
                    requete &= ", Origine = '" & Replace(lstProdud_ver2.Item(i).Origine, "'", "''") & "'"
                    requete &= ", Code_eleveur = 0"
                    requete &= ", Regional = "
                    If (lstProdud_ver2.Item(i).Regional) Then
                        requete &= "1"
                    Else
                        requete &= "0"
                    End If
                    requete &= " where Code_produit = " & lstProdud.Item(i).Code_produit
                    requete &= " and Code_user = " & lstProdud.Item(i).Code_user
                    requete &= " and Code_region_user = " & lstProdud.Item(i).Code_region_user

                    myBaseConnector.LanceRequete(requete)
                Next

                Dim prodVM As New ProduitViewModel
                Dim listProduitOk As List(Of Integer) = Nothing
                Dim erreur As String = ""
                For Each prod In lstProdud_ver2
                    prod.Regional = False
                Next

                ' The Regional = False changes on the tracked partner entities are saved before
                ' they are handed to SupprimerProduit.
                db.SubmitChanges()
                prodVM.SupprimerProduit(lstProdud_ver2, listProduitOk, erreur, True, False)

                ' listProduitOk is read after SupprimerProduit, which is expected to have filled
                ' it with product codes. Partners whose code is absent are renamed with True, and
                ' the suffixed rows below with False.
                For Each prod In lstProdud_ver2
                    If (Not listProduitOk.Contains(prod.Code_produit)) Then
                        ProduitViewModel.RennomerProduitSQL(prod, True)
                    End If
                Next

                For Each prod In lstProdud
                    If (Not listProduitOk.Contains(prod.Code_produit)) Then
                        ProduitViewModel.RennomerProduitSQL(prod, False)
                    End If
                Next
            End If
            ' Regional is nullable, and GetValueOrDefault treats null as not regional, so those
            ' products are included.
            Dim lstProdud_1 As List(Of Produit) = (From source In db.Produit
                                                Where source.Nom.EndsWith("1") And source.Regional.GetValueOrDefault() = False
                                                Select source).ToList()
            If (lstProdud_1.Count > 30) Then
                For Each prod In lstProdud_1
                    ProduitViewModel.RennomerProduitSQL(prod, False)
                Next

            End If
            Return True


        Catch ex As Exception
            Logger.ErrorMessage(ex, GetCurrentMethod())
            Return False
        End Try

    End Function

End Class
