' Builds an Excel optimisation file that lists a computed result's materials with their rates.
' ExtraireCDC names the destination file from the product name, the long date and an OLE
' Automation date. It then passes the workbook name "Fichier optimisation.xlsx" to
' ExtraireCDCLibra. GenererFichierExtraction fills the active sheet of the workbook it receives:
' it renames the sheet, writes a header row, then writes one row per material with positive
' PourcentageMB, highest first. PrintFormule reads Me.cdcACalculer, so that field must hold the
' result before the sheet is filled.
Imports System.Reflection

Partial Public Class ExportProduitOptimisationExcelTousClients
    Inherits ExportProduitOptimisationExcel

#Region "Public"

    Public Overrides Function ExtraireCDC(ByVal produit As Produits.Model.ICompatibiliteProduit, Optional ByVal cdcACalculer As EvremexCDC = Nothing, Optional ByVal ouverture As Boolean = True, Optional cdcModel As CDCEleveurModel = Nothing) As String

        ' Without a product the name has no product part. The ToOADate suffix, a fractional day
        ' count, keeps names from calls at different moments distinct.
        If IsNothing(produit) Then
            Me.destinationFileName = "Fichier optimisation - " & Date.Now.ToLongDateString & " - " & Date.Now.ToOADate & ".xlsx"
        Else
            ' Characters not allowed in a file name, slashes among them, are removed.
            Me.destinationFileName = "Fichier optimisation - " & NomFichierValide(produit.Nom) & " - " & Date.Now.ToLongDateString & " - " & Date.Now.ToOADate & ".xlsx"
        End If

        ExtraireCDCLibra("Fichier optimisation.xlsx", produit, cdcACalculer, Nothing, True, ouverture)
        ' destinationPath is concatenated directly with the file name, so it must already end with
        ' a separator.
        Return Me.destinationPath & Me.destinationFileName

    End Function

#End Region
#Region "Private"
    Friend Overrides Function GenererFichierExtraction(wb As Object) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim feuilleFormule As Object = wb.ActiveSheet
        feuilleFormule.Name = "Formule du mineral"
        Me.PrintFormule(feuilleFormule)
        Return True
    End Function

    Private Sub PrintFormule(ByVal feuilleFormule As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim nbProduits = 0
        Dim listIndice As New List(Of Integer)
        For Each produit As Produit In Me.cdcACalculer.ListeMPResultat
            If produit.PourcentageMB > 0 Then
                nbProduits += 1
            End If
        Next


        ' Row 1 receives the headers in columns 1 and 2, and material rows start at row 2.
        PrintLigneExcel(feuilleFormule, 1, 1, "MP")
        PrintLigneExcel(feuilleFormule, 1, 2, "Taux")

        Dim i As Integer = 0
        ' Keeps only materials with positive PourcentageMB and sorts them in descending order, so
        ' the largest share is written first.
        Dim listeProduits As List(Of Produit) = Me.cdcACalculer.ListeMPResultat.Where(Function(source) source.PourcentageMB > 0).Select(Function(source) source).OrderByDescending(Function(x) x.PourcentageMB).ToList

        For index = 0 To listeProduits.Count - 1
            If listeProduits.Item(index).PourcentageMB > 0 Then
                PrintLigneExcel(feuilleFormule, i + 2, 1, listeProduits.Item(index).NomFormulation)
                If listeProduits.Item(index).PourcentageMB > 0 Then
                    ' The value is multiplied by 100 and rounded to Nb_decimales places, or 3 when
                    ' unset; for example 0.1234 with 1 decimal gives 12.34, then 12.3.
                    Dim pourcentageDecimal = ReglesDArrondiOptimisation.ArrondiValeurTauxProduit(listeProduits.Item(index).PourcentageMB * 100, listeProduits.Item(index).Nb_decimales)
                    PrintLigneExcel(feuilleFormule, i + 2, 2, pourcentageDecimal)
                End If
                ' i counts rows actually written, separately from index, so rows stay contiguous
                ' from row 2.
                i += 1
            End If
        Next

    End Sub


#End Region

End Class
