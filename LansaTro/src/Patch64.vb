''' <summary>
''' Patch number 64 scans every row of two calculation-indicator tables and, for each row whose
''' Valeur is not a comparable number, sets valeur to 0 and statut to 2 with a raw UPDATE keyed on
''' that row's identifying columns. Any exception stops the scan, is logged and makes AppliquerPatch
''' return False, so VerifierPatch leaves the patch unrecorded and it runs again on the next check;
''' rows already updated stay updated.
''' </summary>
Public Class Patch64
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 64
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage des indicateurs calcul"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Loads the whole table into memory and tests each value client-side, while the
            ' updates go through myBaseConnector rather than the db context.
            Dim query = (From cl In db.CalculLigneIndicateurEconomique Select cl).ToList
            Dim requestDelete As String
            For Each indicateur In query
                ' The three comparisons together hold for every ordinary number, so only a value
                ' that satisfies none of them, such as NaN or a null in a nullable property,
                ' reaches the update branch.
                If indicateur.Valeur > 0 Or indicateur.Valeur < 0 Or indicateur.Valeur = 0 Then
                    'rien
                Else
                    requestDelete = "update calcul_ligne_indicateur_economique set valeur = 0, statut = 2 where code_calcul = " + indicateur.Code_calcul.ToString
                    requestDelete = requestDelete + " and code_user = " + indicateur.Code_user.ToString + " and code_region_user = " + indicateur.Code_region_user.ToString
                    requestDelete = requestDelete + " and code_etape_calcul = " + indicateur.Code_etape_calcul.ToString + " and niveau = " & indicateur.Niveau
                    ' The Boolean Robot flag is written as the literal 1 or 0 so the WHERE clause
                    ' matches the stored value.
                    If indicateur.Robot Then
                        requestDelete = requestDelete + " and robot = 1"
                    Else
                        requestDelete = requestDelete + " and robot = 0"
                    End If
                    requestDelete = requestDelete + " and code_ligne_indicateur_economique = " + indicateur.Code_ligne_indicateur_economique.ToString
                    myBaseConnector.LanceRequete(requestDelete)
                End If
            Next
            query = Nothing

            Dim query2 = (From cl In db.IndicateurCalcul Select cl).ToList
            Dim requestDelete2 As String
            ' Same repair for indicateur_calcul, whose last key column is code_indicateur instead
            ' of code_ligne_indicateur_economique.
            For Each indicateur In query2
                If indicateur.Valeur > 0 Or indicateur.Valeur < 0 Or indicateur.Valeur = 0 Then
                    'rien
                Else
                    requestDelete2 = "update indicateur_calcul set valeur = 0, statut = 2 where code_calcul = " + indicateur.Code_calcul.ToString
                    requestDelete2 = requestDelete2 + " and code_user = " + indicateur.Code_user.ToString + " and code_region_user = " + indicateur.Code_region_user.ToString
                    requestDelete2 = requestDelete2 + " and code_etape_calcul = " + indicateur.Code_etape_calcul.ToString + " and niveau = " & indicateur.Niveau
                    If indicateur.Robot Then
                        requestDelete2 = requestDelete2 + " and robot = 1"
                    Else
                        requestDelete2 = requestDelete2 + " and robot = 0"
                    End If
                    requestDelete2 = requestDelete2 + " and code_indicateur = " + indicateur.Code_indicateur.ToString
                    myBaseConnector.LanceRequete(requestDelete2)
                End If
            Next
            query2 = Nothing

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class
