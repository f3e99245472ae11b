' Builds the PDF table for a ration balance by filling a PdfPTable cell by cell, left to right and
' row by row. A header row gives one column per ration line, and each balance entry then adds a
' row with its name, its mix quantity and its per-line values. The text is drawn with the module's
' shared Helvetica fonts, and the width comes from the module's doc page size.
Imports System.Linq
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Partial Module Impression


    Public Function GetTableRationnement(_tableauRationnement As TableauRationnement, _bilanRationnement As BilanRationnementCollection) As PdfPTable


        ' Two fixed columns, label and mix, come before one column per ration line, so three lines
        ' give 5 columns.
        Dim numberColumns As Integer = _tableauRationnement.ListeLignes.Count + 2
        Dim table = New PdfPTable(numberColumns)
        table.TotalWidth = doc.PageSize.Width * 0.9
        With table
            ' Only 5 to 7 columns get explicit widths, with the label column twice as wide as the
            ' others; any other count keeps the table's default equal widths.
            Select Case numberColumns
                Case 5
                    .SetWidths(New Single() {2, 1, 1, 1, 1})
                Case 6
                    .SetWidths(New Single() {2, 1, 1, 1, 1, 1})
                Case 7
                    .SetWidths(New Single() {2, 1, 1, 1, 1, 1, 1})
            End Select


            ' These sizes are set on the shared fonts themselves, so any later text drawn with
            ' them also comes out at 8.
            helvetica.Size = 8
            helveticaBold.Size = 8

            Dim cell As PdfPCell

            cell = New PdfPCell(New Phrase(TraitementChaines.Traduire("Composition en kg MB", False, False, ""), helveticaBold)) With {.HorizontalAlignment = 0, .VerticalAlignment = 5}
            .AddCell(cell)
            cell = New PdfPCell(New Phrase(TraitementChaines.Traduire("Mélange", False, False, ""), helveticaBold)) With {.HorizontalAlignment = 0, .VerticalAlignment = 5}
            .AddCell(cell)


            For Each matiere In _tableauRationnement.ListeLignes
                Dim texte As String
                texte = matiere.Poids & TraitementChaines.Traduire("kgPV", False, False, "")
                cell = New PdfPCell(New Phrase(texte, helveticaBold)) With {.HorizontalAlignment = 1, .VerticalAlignment = 5}
                .AddCell(cell)

            Next
            For Each bilan In _bilanRationnement
                cell = New PdfPCell(New Phrase(bilan.Nom, helveticaBold)) With {.HorizontalAlignment = 2, .VerticalAlignment = 5}
                .AddCell(cell)
                cell = New PdfPCell(New Phrase(Format(bilan.QuantiteMelange, "#0.#"), helvetica)) With {.HorizontalAlignment = 2, .VerticalAlignment = 5}
                .AddCell(cell)
                ' Take keeps as many values as there are line columns, so three lines keep only
                ' Valeur1 to Valeur3.
                For Each valeur In New Nullable(Of Single)() {bilan.Valeur1, bilan.Valeur2, bilan.Valeur3, bilan.Valeur4, bilan.Valeur5}.Take(numberColumns - 2)
                    If Not IsNothing(valeur) Then
                        Dim formatValeur As String = "#0.00"
                        ' Values above 500 drop trailing zeros, so 612.5 prints as "612.5" while
                        ' 12.5 prints as "12.50".
                        If valeur > 500 Then
                            formatValeur = "#0.##"
                        End If
                        cell = New PdfPCell(New Phrase(Format(valeur, formatValeur), helvetica)) With {.HorizontalAlignment = 2, .VerticalAlignment = 5}
                        .AddCell(cell)
                    Else
                        ' The empty cell keeps the cell count per row intact, because the table
                        ' fills cells in sequence and a missing one would shift every later value.
                        cell = New PdfPCell(New Phrase("", helvetica)) With {.HorizontalAlignment = 2, .VerticalAlignment = 5}
                        .AddCell(cell)
                    End If

                Next
            Next

        End With
        Return table
    End Function


End Module
