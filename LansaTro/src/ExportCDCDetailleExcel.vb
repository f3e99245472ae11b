' Builds a detailed Excel extraction of an optimisation. It names a timestamped output file, then
' delegates to ExtraireCDCLibra, which is given the template name. GenererFichierExtraction takes
' the workbook, grows it to eight named sheets and fills each one from the shared model and
' cdcACalculer state. Styles are created first, so every header range can later be given the
' "Entete" style. The ration and ration-intake sheets are hidden when the model has no ration. The
' two "sans mini" sheets are filled only outside test mode.
Imports Sandifeed.This.Report.Excel
Imports LansaTro.Produits.Model

Partial Public Class ExportCDCDetailleExcel
    Inherits ExportProduitOptimisationExcel

    Public Overrides Function ExtraireCDC(ByVal produit As ICompatibiliteProduit, Optional ByVal cdcACalculer As EvremexCDC = Nothing,
                                  Optional ByVal ouverture As Boolean = True, Optional ByVal cdcModel As CDCEleveurModel = Nothing) As String

        ' The name joins the long date with the OLE Automation date number, whose fractional part
        ' encodes the time of day, so two exports on the same day get different file names.
        destinationFileName = "Extraction optimisation - " & DateTime.Now.ToLongDateString() & " - " & CStr(DateTime.Now.ToOADate()) & ".xlsx"
        ' The template "Extraction optimisation.xlsx" and the model are passed on, together with
        ' the two fixed flags False and True; the ouverture argument is not forwarded.
        ExtraireCDCLibra("Extraction optimisation.xlsx", produit, cdcACalculer, cdcModel, False, True)

        ' The caller always receives an empty string, whatever the extraction produced.
        Return ""
    End Function

    Friend Overrides Function GenererFichierExtraction(ByVal wb As Object) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' ajout 7 feuilles
        For index = 1 To 7
            ' Seven sheets are added, and the code then renames Sheets(1) through Sheets(8), so it
            ' relies on the workbook already holding at least one sheet.
            wb.Worksheets.Add()
        Next

        Dim feuilleRation = wb.Sheets(1)
        feuilleRation.Name = "Ration"

        Dim feuilleApports = wb.Sheets(2)
        feuilleApports.Name = "Apports Ration"

        Dim feuilleMP = wb.Sheets(3)
        feuilleMP.Name = "MP"

        Dim feuilleCDC = wb.Sheets(4)
        feuilleCDC.Name = "CDC"

        Dim feuilleFormuleMineralAvecMini = wb.Sheets(5)
        feuilleFormuleMineralAvecMini.Name = "Formule du mineral avec mini"

        Dim feuillePrixAvecMini = wb.Sheets(6)
        feuillePrixAvecMini.Name = "Prix avec mini"

        Dim feuilleFormuleMineralSansMini = wb.Sheets(7)
        feuilleFormuleMineralSansMini.Name = "Formule du mineral sans mini"

        Dim feuillePrixSansMini = wb.Sheets(8)
        feuillePrixSansMini.Name = "Prix sans mini"

        ' The print methods below assign the style name "Entete", so the styles must exist before
        ' any of them runs.
        CreateStyles(feuilleRation)

        ' Called before every print step, so it has finished before any sheet is written.
        RemplirListeMP()

        PrintRationCommun(feuilleRation)
        PrintApports(feuilleApports)
        PrintMP(feuilleMP)
        PrintCDC(feuilleCDC)
        ' The "avec mini" pair of sheets reads ListeMPResultat and ListeNutrimentsComplete; the
        ' "sans mini" pair below reads the SansMini variants of the same lists.
        PrintFormuleCDC(feuilleFormuleMineralAvecMini, model.CDCACalculer.ListeMPResultat, model.CDCACalculer.ListeNutrimentsComplete)
        PrintPrix(feuillePrixAvecMini, model.CDCACalculer.ListeMPResultat)

        ' In test mode the "sans mini" sheets are hidden, not deleted, so the workbook still has
        ' eight sheets with the same names.
        If Not Declarations.VERSION_TEST Then

            PrintFormuleCDC(feuilleFormuleMineralSansMini, model.CDCACalculer.ListeMPResultatSansMini, model.CDCACalculer.ListeNutrimentsCompleteSansMini)
            PrintPrix(feuillePrixSansMini, model.CDCACalculer.ListeMPResultatSansMini)
        Else

            feuilleFormuleMineralSansMini.Visible = False
            feuillePrixSansMini.Visible = False
        End If


        ' Returns True on every path that completes.
        Return True

    End Function

    ''' <summary>
    ''' Writes a matrix of products by nutrients. Rows 1 to 3 and row 5 hold product headers, column
    ''' 1 holds labels, and each product n (from 0) takes column n+2.
    ''' </summary>
    Private Sub PrintRationCommun(ByVal feuilleRation As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Without a ration the sheet is only hidden, so the sheet indexes used in
        ' GenererFichierExtraction stay valid.
        If Not IsNothing(model.Ration) Then

            Dim donnees = model.Ration.EtapeEnCours.Donnees

            feuilleRation.Cells(5, 1).Value = "Nutriment"
            feuilleRation.Cells(1, 1).Value = "Produit"
            feuilleRation.Cells(2, 1).Value = "Qté MS"
            feuilleRation.Cells(3, 1).Value = "Qté MB"

            'print toutes les lignes de nutriments
            For rowNutriment = 0 To donnees.ListeNutrimentsCompleteEtapeEnCours.Count - 1
                ' Nutrient rows start at row 6, just under the row 5 header. For example, nutrient
                ' index 0 goes to A6 and index 2 to A8.
                feuilleRation.Cells(6 + rowNutriment, 1).Value = donnees.ListeNutrimentsCompleteEtapeEnCours(rowNutriment).NutrimentX.NomTraduction
            Next

            'print toutes les colonnes de produits
            For colProduit = 0 To donnees.ListeProduitCumulee.Count - 1
                feuilleRation.Cells(1, colProduit + 2).Value = donnees.ListeProduitCumulee(colProduit).ProduitCalculInfoX.Nom_produit
                feuilleRation.Cells(2, colProduit + 2).Value = donnees.ListeProduitCumulee(colProduit).Quantite_MS
                feuilleRation.Cells(3, colProduit + 2).Value = donnees.ListeProduitCumulee(colProduit).Quantite_MB

                ' The product name is repeated in row 5 so that it sits directly above that
                ' product's nutrient column.
                feuilleRation.Cells(5, colProduit + 2).Value = donnees.ListeProduitCumulee(colProduit).ProduitCalculInfoX.Nom_produit

                'boucle sur les lignes de nutriment
                For rowNutriment = 0 To donnees.ListeNutrimentsCompleteEtapeEnCours.Count - 1

                    Dim codeNutriment = donnees.ListeNutrimentsCompleteEtapeEnCours(rowNutriment).Code_nutriment

                    ' Every nutrient value is scanned for each product and nutrient pair. If
                    ' several entries match, the last one written stays in the cell.
                    For Each valeurNutritionnel In model.Ration.ListeNutrimentsEnCours
                        If valeurNutritionnel.Code_nutriment = codeNutriment AndAlso
                           valeurNutritionnel.Code_produit = donnees.ListeProduitCumulee(colProduit).Code_produit Then

                            ' Nutrient code 1 is written with its MB value; every other code uses
                            ' its MS value.
                            If valeurNutritionnel.Code_nutriment = 1 Then
                                feuilleRation.Cells(rowNutriment + 6, colProduit + 2).Value = valeurNutritionnel.ValeurMB
                            Else
                                feuilleRation.Cells(rowNutriment + 6, colProduit + 2).Value = valeurNutritionnel.ValeurMS
                            End If

                        End If

                    Next

                Next

            Next

            ' The header spans column 1 to column Count+1. For example, with 3 products it covers
            ' A1:D1, and row 5 likewise covers A5:D5.
            Dim ligne1Range = feuilleRation.Range(feuilleRation.Cells(1, 1), feuilleRation.Cells(1, donnees.ListeProduitCumulee.Count + 1))
            Dim entete1 = DirectCast(ligne1Range, Object)

            Dim ligneNutrimentRange = feuilleRation.Range(feuilleRation.Cells(5, 1), feuilleRation.Cells(5, donnees.ListeProduitCumulee.Count + 1))
            Dim entete2 = DirectCast(ligneNutrimentRange, Object)
            For Each elem In {entete1, entete2}
                elem.Style = "Entete"
            Next

        Else
            feuilleRation.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Lists each nutrient of the current step with its intake from the ration. Data starts at row
    ''' 4, under the header in row 3.
    ''' </summary>
    Private Sub PrintApports(ByVal feuilleApports As Object)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' When no ration exists the sheet is hidden rather than left empty.
        If Not IsNothing(model.Ration) Then

            feuilleApports.Cells(1, 1).Value = "Apports de ration"
            feuilleApports.Cells(3, 1).Value = "Nutriment"
            feuilleApports.Cells(3, 2).Value = "Apport"

            Dim donnees = model.Ration.EtapeEnCours.Donnees

            For rowNutriment = 0 To donnees.ListeNutrimentsEtapeEnCours.Count - 1
                feuilleApports.Cells(rowNutriment + 4, 1).Value = donnees.ListeNutrimentsEtapeEnCours(rowNutriment).NutrimentX.NomTraduction
                'Pour le minéral on change l'apport, pour avoir le phosphore apportes par ration
                If donnees.ListeNutrimentsEtapeEnCours(rowNutriment).Code_nutriment = 31 Then
                    ' Codes 31 and 33 do not go through the MSTI product; they take the P and Ca
                    ' values directly from Apports.
                    feuilleApports.Cells(rowNutriment + 4, 2).Value = donnees.Apports.P
                ElseIf donnees.ListeNutrimentsEtapeEnCours(rowNutriment).Code_nutriment = 33 Then
                    feuilleApports.Cells(rowNutriment + 4, 2).Value = donnees.Apports.Ca
                Else
                    ' Every other nutrient is its Valeur times MSTI. For example, a Valeur of 0.5
                    ' with an MSTI of 20 writes 10.
                    feuilleApports.Cells(rowNutriment + 4, 2).Value =
                            donnees.ListeNutrimentsEtapeEnCours(rowNutriment).Valeur * donnees.Apports.MSTI
                End If

            Next

            Dim enteteRange = feuilleApports.Range(feuilleApports.Cells(3, 1), feuilleApports.Cells(3, 2))
            Dim entete = DirectCast(enteteRange, Object)
            For Each elem In {entete}
                elem.Style = "Entete"
            Next
        Else
            feuilleApports.Visible = False
        End If


    End Sub

    ''' <summary>
    ''' Lays out the CDC sheet in fixed blocks. Chosen raw materials start at row 2 in columns A and
    ''' B, and the dosage sits on row 9. Four nutrient tables then share rows 14 onward, all in the
    ''' same ListeNutriments order.
    ''' </summary>
    Private Sub PrintCDC(ByVal feuilleCDC As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        feuilleCDC.Cells(1, 1).Value = "MP"
        feuilleCDC.Cells(1, 2).Value = "Quantité"

        feuilleCDC.Cells(9, 1).Value = "Posologie"
        feuilleCDC.Cells(9, 6).Value = "Posologie corr"
        feuilleCDC.Cells(9, 3).Value = "g/animal/jour"
        feuilleCDC.Cells(9, 8).Value = "g/animal/jour"


        ' Product index n goes to row n+2. For example, the first product is on row 2 and the
        ' third on row 4.
        For rowMP = 0 To cdcACalculer.ListeProduitChoisiLocal.Count - 1
            feuilleCDC.Cells(rowMP + 2, 1).Value = cdcACalculer.ListeProduitChoisiLocal(rowMP).Libelle
            feuilleCDC.Cells(rowMP + 2, 2).Value = cdcACalculer.ListeProduitChoisiLocal(rowMP).Quantite
        Next

        ' Row 9 holds two dosages: Posologie_mineral in column B, and Posologie_hors_options in
        ' column G (written further down).
        feuilleCDC.Cells(9, 2).Value = cdcACalculer.Posologie_mineral

        feuilleCDC.Cells(13, 1).Value = "Contraintes"
        feuilleCDC.Cells(13, 2).Value = "Mini"
        feuilleCDC.Cells(13, 3).Value = "Maxi"

        ' First table, columns A to C: the raw Mini and Maxi of each nutrient. Nutrient index n is
        ' written on row n+14.
        For rowNut = 0 To cdcACalculer.ListeNutriments.Count - 1
            Dim code_Nutriment = cdcACalculer.ListeNutriments(rowNut).Code_nutriment
            feuilleCDC.Cells(rowNut + 14, 1).Value = cdcACalculer.ListeNutriments(rowNut).NutrimentX.NomTraduction
            feuilleCDC.Cells(rowNut + 14, 2).Value = cdcACalculer.ListeNutriments(rowNut).Mini
            feuilleCDC.Cells(rowNut + 14, 3).Value = cdcACalculer.ListeNutriments(rowNut).Maxi
        Next

        feuilleCDC.Cells(9, 7).Value = cdcACalculer.Posologie_hors_options

        feuilleCDC.Cells(13, 6).Value = "Contraintes corr"
        feuilleCDC.Cells(13, 7).Value = "Qté Mini"
        feuilleCDC.Cells(13, 8).Value = "Qté Maxi"

        ' Second table, columns F to H: the adjusted bounds, MiniAjuste and MaxiAjuste, on the
        ' same rows as the first table.
        For rowNut = 0 To cdcACalculer.ListeNutriments.Count - 1
            Dim code_Nutriment = cdcACalculer.ListeNutriments(rowNut).Code_nutriment
            feuilleCDC.Cells(rowNut + 14, 6).Value = cdcACalculer.ListeNutriments(rowNut).NutrimentX.NomTraduction
            feuilleCDC.Cells(rowNut + 14, 7).Value = cdcACalculer.ListeNutriments(rowNut).MiniAjuste
            feuilleCDC.Cells(rowNut + 14, 8).Value = cdcACalculer.ListeNutriments(rowNut).MaxiAjuste
        Next

        feuilleCDC.Cells(13, 11).Value = "Contrainte minéral (en unité/kg)"
        feuilleCDC.Cells(13, 12).Value = "Mini"
        feuilleCDC.Cells(13, 13).Value = "Maxi"

        ' Third table, columns K to M: the bounds corrected by dosage, with the header stating
        ' they are per kg.
        For rowNut = 0 To cdcACalculer.ListeNutriments.Count - 1
            Dim code_Nutriment = cdcACalculer.ListeNutriments(rowNut).Code_nutriment
            feuilleCDC.Cells(rowNut + 14, 11).Value = cdcACalculer.ListeNutriments(rowNut).NutrimentX.NomTraduction
            feuilleCDC.Cells(rowNut + 14, 12).Value = cdcACalculer.ListeNutriments(rowNut).MiniCorrigeParPosologie
            feuilleCDC.Cells(rowNut + 14, 13).Value = cdcACalculer.ListeNutriments(rowNut).MaxiCorrigeParPosologie
        Next

        feuilleCDC.Cells(13, 15).Value = "Nutriment"
        feuilleCDC.Cells(13, 16).Value = "Valeur cumulée"

        ' Fourth table, columns O and P: the cumulated AppHorsOptions value of each nutrient.
        For rowNut = 0 To cdcACalculer.ListeNutriments.Count - 1
            Dim code_Nutriment = cdcACalculer.ListeNutriments(rowNut).Code_nutriment
            feuilleCDC.Cells(rowNut + 14, 15).Value = cdcACalculer.ListeNutriments(rowNut).NutrimentX.NomTraduction
            feuilleCDC.Cells(rowNut + 14, 16).Value = cdcACalculer.ListeNutriments(rowNut).AppHorsOptions
        Next


        Dim enteteRange = feuilleCDC.Range(feuilleCDC.Cells(1, 1), feuilleCDC.Cells(1, 2))
        Dim entete1 = DirectCast(enteteRange, Object)

        Dim enteteRange2 = feuilleCDC.Range(feuilleCDC.Cells(13, 1), feuilleCDC.Cells(13, 3))
        Dim entete2 = DirectCast(enteteRange2, Object)

        Dim enteteRange3 = feuilleCDC.Range(feuilleCDC.Cells(13, 6), feuilleCDC.Cells(13, 8))
        Dim entete3 = DirectCast(enteteRange3, Object)

        Dim enteteRange4 = feuilleCDC.Range(feuilleCDC.Cells(13, 11), feuilleCDC.Cells(13, 13))
        Dim entete4 = DirectCast(enteteRange4, Object)

        Dim enteteRange5 = feuilleCDC.Range(feuilleCDC.Cells(13, 15), feuilleCDC.Cells(13, 16))
        Dim entete5 = DirectCast(enteteRange5, Object)

        ' Only the header cells receive the "Entete" style; the data cells keep their default
        ' style.
        For Each elem In {entete1, entete2, entete3, entete4, entete5}
            elem.Style = "Entete"
        Next
    End Sub

End Class
