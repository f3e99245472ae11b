''' <summary>
''' Patch 75 fills missing Evremex base and formula codes, and only when Icownic is False. First,
''' each regional product of the base region that lacks either code copies both codes from the
''' national product whose code and country match its origin product and entity. When several
''' national products match, the last one in the list wins. Then each mineral Evremex product that
''' lacks either code copies from the regional product matching its origin code and region, so it
''' can take values filled in by the first pass. Every product in that second list has Base_cdc
''' cleared, matched or not. Changes are submitted after each pass.
''' </summary>
Public Class Patch75

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 75
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Remplissage des formules"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Using dbTemp As New Basesandeasy
                If GestionInterfaces.ApplicationJalveLio.Icownic = False Then
                    Dim listeProdNat As List(Of ProduitNational) = ProduitNationalRepository.GetListeElements(False)
                    Dim listeProdReg As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeElementsParam(False, CODE_REGION_BASE, True, True)
                    Dim listeProd As List(Of Produit) = ProduitRepository.GetListeElementsMinerauxEvremex()

                    For Each prodReg In listeProdReg
                        If IsNothing(prodReg.Code_evremex_base) Or IsNothing(prodReg.Code_evremex_formule) Then
                            For Each prodNat In listeProdNat
                                If prodNat.Code_produit_national = prodReg.Code_produit_orig Then
                                    If prodNat.Code_pays = prodReg.Code_entite_orig Then
                                        prodReg.Code_evremex_base = prodNat.Code_evremex_base
                                        prodReg.Code_evremex_formule = prodNat.Code_evremex_formule

                                    End If
                                End If
                            Next
                        End If

                    Next
                    db.SubmitChanges()
                    For Each prodCdc In listeProd
                        If IsNothing(prodCdc.Code_evremex_base) Or IsNothing(prodCdc.Code_evremex_formule) Then
                            For Each prodReg In listeProdReg
                                If prodReg.Code_produit_regional = prodCdc.Code_produit_orig Then
                                    If prodReg.Code_region = prodCdc.Code_entite_orig Then
                                        prodCdc.Code_evremex_base = prodReg.Code_evremex_base
                                        prodCdc.Code_evremex_formule = prodReg.Code_evremex_formule

                                    End If
                                End If
                            Next
                        End If
                        prodCdc.Base_cdc = False
                    Next
                    db.SubmitChanges()

                End If
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try


    End Function
End Class
