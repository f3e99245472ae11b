''' <summary>
''' Fills Code_type_ration for calculations with production code 2, 3, 4 or 54 that have none. Code
''' 54 rows are changed in memory to production 3 and ration type 3 and saved by SubmitChanges. The
''' others get type 1 or 2 through direct SQL updates, chosen from their ProduitCalcul rows. It
''' returns True on success, or False after logging any error.
''' </summary>
Public Class Patch63
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 63
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Ajout des types ration"
    End Function
    Public Overrides Function AppliquerPatch() As Boolean
        Try

            Dim lstCalcul = (From source In db.Calcul
                             Where {2, 3, 4, 54}.Contains(source.Code_production) And
                                source.Code_type_ration Is Nothing).ToList()


            For Each calcul In lstCalcul
                If calcul.Code_production = 54 Then
                    '@analyse d'herbe
                    calcul.Code_production = 3
                    calcul.Code_type_ration = 3
                Else

                    ' Counts this calculation's ProduitCalcul rows, matched on calculation, user
                    ' and region, whose Code_etape_calcul exceeds 9. A count of 0 gives type 1,
                    ' and any other count gives type 2; for example, rows at steps 5 and 12 count
                    ' 1 and give type 2.
                    Dim lstProduits = (From qte In db.ProduitCalcul
                                       Where qte.Code_etape_calcul > 9 And qte.Code_calcul = calcul.Code_calcul _
                                       And qte.Code_user = calcul.Code_user And qte.Code_region_user = calcul.Code_region_user).Count()

                    If lstProduits = 0 Then
                        myBaseConnector.LanceRequete("update CALCUL set Code_type_ration = 1 " &
                                                     " where code_calcul = " & calcul.Code_calcul &
                                                     " and code_user = " & calcul.Code_user &
                                                     " and code_region_user = " & calcul.Code_region_user)
                    Else
                        myBaseConnector.LanceRequete("update CALCUL set Code_type_ration = 2 " &
                                                     " where code_calcul = " & calcul.Code_calcul &
                                                     " and code_user = " & calcul.Code_user &
                                                     " and code_region_user = " & calcul.Code_region_user)
                    End If
                End If
            Next

            ' Saves the in-memory changes made to code-54 rows; the other rows were already
            ' updated by the SQL statements above.
            db.SubmitChanges()

            lstCalcul = Nothing

            Return True
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

End Class
