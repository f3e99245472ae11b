''' <summary>
''' Clears a calculation's link to a previous calculation when that previous one has no product
''' rows, working on the shared Declarations.db context. For each such link, the previous
''' calculation is deleted if CalculViewModel allows it. Any exception is logged and turned into a
''' False result.
''' </summary>
Public Class Patch55
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 55
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Recuperation des rations alternatives"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Dim listCalcul = New List(Of Calcul)

            ' Only a positive previous code counts as a link; zero or negative values are skipped.
            Dim listTemp = (From c In Declarations.db.Calcul
                         Where c.Code_calcul_prec > 0
                         Select c).ToList

            For Each Calcul In listTemp
                Dim calculPrec = Calcul

                Dim listProduitCalcul = (From pc In Declarations.db.ProduitCalcul
                                      Where pc.Code_calcul = calculPrec.Code_calcul_prec And
                                            pc.Code_user = calculPrec.Code_user And
                                            pc.Code_region_user = calculPrec.Code_region_user
                                      Select pc).ToList

                ' The link is marked for clearing whether or not CalculSupprimable lets the
                ' previous calculation be deleted.
                If listProduitCalcul.Count = 0 Then
                    listCalcul.Add(calculPrec)
                    If CalculViewModel.CalculSupprimable(calculPrec.Code_calcul_prec, calculPrec.Code_user, calculPrec.Code_region_user) Then
                        CalculViewModel.SupprimerCalcul(calculPrec.Code_calcul_prec, calculPrec.Code_user, calculPrec.Code_region_user)
                    End If
                End If
            Next

            ' Links are cleared only after the loop, then saved with one SubmitChanges.
            For Each calcul In listCalcul
                calcul.Code_calcul_prec = Nothing
            Next

            Declarations.db.SubmitChanges()

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return False
        End Try
    End Function
End Class
