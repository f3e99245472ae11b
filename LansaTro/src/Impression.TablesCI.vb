' Draws two iTextSharp tables of CI supplement quantities onto the shared PDF canvas, sized and
' placed from a ModeleBouton's position and Ech scale. ImprimerTableCIRobot writes five rows,
' taken from indexes 0 to 4 of ListeNiveauCINbJours. Each row holds a start, an end and
' per-product quantities, and the method returns the table's width. ImprimerTableCI writes one row
' per step of a 25-unit range read from an interval string, with per-product quantities, MAT, two
' nutrient values and SCA/animal. Both take product headers from the level at index 1 and switch
' between the step's own quantity and a cumulated quantity on RationEnCours.Cumul_ci. When nbJours
' is True, ImprimerTableCI shifts right by widthRobot so it sits beside the robot table, which is
' drawn at the same origin.
Imports LansaTro.CalculColonneStandard
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Reflection

Partial Module Impression


    ''' <summary>
    ''' Builds a table with qteColonnes + 4 columns: the row value, qteColonnes - 1 product columns,
    ''' then MAT, Cellulose, Amidon and SCA/animal. Only 2, 3 and 4 are handled; any other count
    ''' draws nothing. Rows run from the first number in intervalle to that number plus 25, in steps
    ''' of pasProgression.
    ''' </summary>
    Private Sub ImprimerTableCI(myBouton As ModeleBouton, rationCI As EtapeCalcul, qteColonnes As Integer, intervalle As String, pasProgression As Single, texte As String, sizeHeader As Single, nbJours As Boolean, widthRobot As Single)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim myTable As PdfPTable
            Dim x As Integer
            Select Case qteColonnes
                Case 2
                    myTable = New PdfPTable(6) With {.TotalWidth = Utilities.MillimetersToPoints(120 * myBouton.Ech)}
                    ' SetWidths takes relative widths; these sum to about 1.538, so at Ech 1 the
                    ' single product column gets 25% of 120 mm (30 mm) and each other column 15%
                    ' (18 mm).
                    myTable.SetWidths(New Single() {0.23076923F, 0.3846154F, 0.23076923F, 0.23076923F, 0.23076923F, 0.23076923F})
                Case 3
                    myTable = New PdfPTable(7) With {.TotalWidth = Utilities.MillimetersToPoints(120 * myBouton.Ech)}
                    ' Here the two product columns get 20% each (24 mm at Ech 1) and the five
                    ' other columns 12% each (14.4 mm).
                    myTable.SetWidths(New Single() {0.16666667F, 0.2777778F, 0.2777778F, 0.16666667F, 0.16666667F, 0.16666667F, 0.16666667F})
                Case 4
                    myTable = New PdfPTable(8) With {.TotalWidth = Utilities.MillimetersToPoints(120 * myBouton.Ech)}
                    myTable.SetWidths(New Single() {0.16666667F, 0.2777778F, 0.2777778F, 0.2777778F, 0.16666667F, 0.16666667F, 0.16666667F, 0.16666667F})
                Case Else
                    myTable = Nothing
            End Select
            ' myTable is Nothing for an unsupported column count, so filling and drawing are both
            ' skipped without raising an error.
            If IsNothing(myTable) = False Then
                helvetica.Size = 10 * myBouton.Ech
                ' The title spans every column, so it fills the first row on its own.
                Dim cellMatiereSecheCI As New PdfPCell(New Phrase(texte, helvetica)) With {.Colspan = qteColonnes + 4, .HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER}
                myTable.AddCell(cellMatiereSecheCI)
                helvetica.Size = 8 * myBouton.Ech
                myTable.AddCell(New PdfPCell(New Phrase(Traduire("Niv.prod.", False, False, ""), helvetica)))
                helvetica.Size = sizeHeader
                ' Product names come from the level at index 1 and head every data row; at most
                ' three are written. PdfPTable fills cells left to right and wraps when a row is
                ' full, so the header and each data row must each add exactly qteColonnes - 1
                ' product cells for the columns to line up.
                If IsNothing(rationCI.ListeNiveauCI(1)) = False Then
                    For i = 0 To Math.Min(3, rationCI.ListeNiveauCI(1).Donnees.ListeProduitCalcul.Count) - 1
                        myTable.AddCell(New PdfPCell(New Phrase(rationCI.ListeNiveauCI(1).Donnees.ListeProduitCalcul.Item(i).ProduitX.Nom, helvetica)))
                    Next
                End If
                myTable.AddCell(New PdfPCell(New Phrase(Traduire("MAT", False, False, ""), helvetica)))
                myTable.AddCell(New PdfPCell(New Phrase(Traduire("Cellulose", False, False, ""), helvetica)))
                myTable.AddCell(New PdfPCell(New Phrase(Traduire("Amidon", False, False, ""), helvetica)))
                myTable.AddCell(New PdfPCell(New Phrase(Traduire("SCA/animal", False, False, ""), helvetica)))


                Dim hdprogressionNbJours As String = ""
                x = 1
                ' Collects characters up to the first "-", so "20-45" gives "20"; a string without
                ' "-" is taken whole.
                While Mid(intervalle, x, 1) <> "-" And x <= Len(intervalle) ' l'intervalle va de 20 à 45, il est stocké dans une chaine de caractère "20-45", il faut donc isoler la premiere valeur.
                    hdprogressionNbJours = hdprogressionNbJours & Mid(intervalle, x, 1)
                    x += 1
                End While
                Dim hdMin As Single = Val(hdprogressionNbJours)
                ' Only the lower bound is read, so the range always spans 25 units: "20-45" with
                ' pasProgression 5 gives rows 20, 25, 30, 35, 40 and 45.
                Dim hdMax As Single = hdMin + 25
                For hdt = hdMin To hdMax Step pasProgression
                    ' Picks the level whose PlageHorDe equals the row value exactly.
                    ' SingleOrDefault gives Nothing when none matches and throws when several do,
                    ' which the Catch reports. It is typed As Object, so .Donnees below is
                    ' resolved at run time.
                    Dim rationCInbJours As Object = rationCI.ListeNiveauCI.Where(Function(niv) niv.PlageHorDe = hdt).Select(Function(niv) niv).SingleOrDefault
                    'Ecriture de la cellule du jour.
                    Dim cellule As New PdfPCell(New Phrase(hdt, helvetica)) With {.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT} 'Set a cell
                    myTable.AddCell(cellule) ' Add cell to table
                    Dim donneesCI As DonneesCalcul
                    If IsNothing(rationCInbJours) = False Then
                        donneesCI = rationCInbJours.Donnees
                        Dim j As Integer = 0
                        For Each prodCINbJ In rationCInbJours.Donnees.ListeProduitCalcul
                            ' Stops after three product cells, matching the header's cap of three.
                            If j > 2 Then 'On vérifie qu'il n'y a pas déjà 3 produits
                                Exit For
                            End If
                            '**** Il faut prendre les produits CI de l'étape en cours. *****
                            If RationEnCours.Cumul_ci = False Then ' En etape, on affiche la quantite du produit ajouté.
                                If prodCINbJ.Quantite_MB < 1 Then
                                    cellule = New PdfPCell(New Phrase(Format(prodCINbJ.Quantite_MB, "###0.00"), helvetica))
                                Else
                                    cellule = New PdfPCell(New Phrase(Format(prodCINbJ.Quantite_MB, "###0.0"), helvetica))
                                End If
                            Else 'En cumulé, on représente la quantité réelle intégrée dans la ration.
                                ' Cumulated: starts from this level's quantity and adds each entry
                                ' of rationCI's cumulated list with the same product code,
                                ' converted by Val. For example, 2.0 + 1.5 + 0.3 prints "3.8".
                                Dim prodTotMB = prodCINbJ.Quantite_MB
                                For Each prodDansRationTot In rationCI.Donnees.ListeProduitCumulee
                                    If prodDansRationTot.Code_produit = prodCINbJ.Code_produit Then
                                        prodTotMB += Val(prodDansRationTot.Quantite_MB)
                                    End If
                                Next
                                If prodTotMB < 1 Then
                                    cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.00"), helvetica))
                                Else
                                    cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.0"), helvetica))
                                End If
                            End If

                            cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                            myTable.AddCell(cellule)
                            j += 1
                        Next
                    Else
                        ' No level for this row value: the remaining columns use the current
                        ' step's data. The product cells show 0.00 or, when cumulated, the ration
                        ' total for the product at position j of the level at index 1, which
                        ' therefore needs at least qteColonnes - 1 products.
                        donneesCI = RationEnCours.EtapeEnCours.Donnees
                        For j = 0 To qteColonnes - 2
                            '**** Il faut prendre les produits CI de l'étape en cours. *****
                            If RationEnCours.Cumul_ci = False Then
                                cellule = New PdfPCell(New Phrase(Format(0, "###0.00"), helvetica))
                            Else
                                Dim prodTotMB As Single = 0
                                For Each prodDansRationTot In rationCI.Donnees.ListeProduitCumulee
                                    If IsNothing(rationCI.ListeNiveauCI(1)) = False Then
                                        If prodDansRationTot.Code_produit = rationCI.ListeNiveauCI(1).Donnees.ListeProduitCalcul(j).Code_produit Then
                                            prodTotMB += Val(prodDansRationTot.Quantite_MB)
                                        End If
                                    End If
                                Next
                                If prodTotMB < 1 Then
                                    cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.00"), helvetica))
                                Else
                                    cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.0"), helvetica))
                                End If
                            End If

                            cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                            myTable.AddCell(cellule)
                        Next
                    End If

                    '****** LA suite de la table ************
                    Dim pvMB As Single = 0

                    ' pvMB is PDIE divided by MSTI and then by 10, so 1000 / 10 / 10 gives 10.0;
                    ' it stays 0 when MSTI is 0 instead of dividing.
                    If donneesCI.Apports.MSTI <> 0 Then
                        pvMB = Val(donneesCI.Apports.SystemeProteique.PDIE) / Val(donneesCI.Apports.MSTI) / 10
                    End If
                    cellule = New PdfPCell(New Phrase(Format(pvMB, "###0.0"), helvetica))
                    myTable.AddCell(cellule)
                    ' Nutrient code 5 fills this column and code 130 the next. A missing nutrient
                    ' writes an empty cell so the columns stay aligned, and a duplicated code
                    ' makes SingleOrDefault throw.
                    Dim debNutrimentCI = donneesCI.ListeNutrimentsEtapeEnCours.Where(Function(source) source.Code_nutriment = 5).Select(Function(source) source).SingleOrDefault
                    If IsNothing(debNutrimentCI) = False Then
                        cellule = New PdfPCell(New Phrase(Format(debNutrimentCI.Valeur, "###0.0"), helvetica))
                    Else
                        cellule = New PdfPCell(New Phrase("", helvetica))
                    End If

                    myTable.AddCell(cellule)
                    Dim finNutrimentCI = donneesCI.ListeNutrimentsEtapeEnCours.Where(Function(source) source.Code_nutriment = 130).Select(Function(source) source).SingleOrDefault
                    If IsNothing(finNutrimentCI) = False Then
                        cellule = New PdfPCell(New Phrase(Format(finNutrimentCI.Valeur, "###0.0"), helvetica))
                    Else
                        cellule = New PdfPCell(New Phrase("", helvetica))
                    End If

                    myTable.AddCell(cellule)

                    ' Last column of the row: SCA/animal from the economic indicators, with two
                    ' decimals.
                    cellule = New PdfPCell(New Phrase(Format(donneesCI.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques.SCAAnimal, "###0.00"), helvetica))
                    myTable.AddCell(cellule)
                Next
                If nbJours = False Then
                    ' WriteSelectedRows(0, -1, ...) draws every row with the table's top-left
                    ' corner at the converted button position plus the offsets.
                    myTable.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 18), ConvertY(myBouton.Ypos + 16), canvas)
                Else
                    ' With nbJours, the table moves right by widthRobot plus ConvertX(5). This
                    ' clears a table of that width drawn at the same origin, which is where
                    ' ImprimerTableCIRobot draws.
                    myTable.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 18) + widthRobot + ConvertX(5), ConvertY(myBouton.Ypos + 16), canvas)
                End If

            End If

        Catch ex As Exception
            ' Errors are reported, not rethrown; drawing is the last step, so a failure while
            ' filling leaves nothing on the canvas.
            ErrorMessage(ex, MethodBase.GetCurrentMethod)

        End Try

    End Sub
    ''' <summary>
    ''' Builds a table with qteColonnes + 1 columns: Début, Fin and qteColonnes - 1 product columns.
    ''' It draws the table at the origin ImprimerTableCI uses without nbJours and returns its width
    ''' in points, so that table can be placed beside it.
    ''' </summary>
    Private Function ImprimerTableCIRobot(myBouton As ModeleBouton, rationCI As EtapeCalcul, qteColonnes As Integer, sizeHeader As Single) As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim myTable As PdfPTable
            Dim titreTable As String = Traduire("Complémentation fixe / Nb jours", False, False, "")

            Select Case qteColonnes
                Case 2
                    myTable = New PdfPTable(3) With {.TotalWidth = Utilities.MillimetersToPoints(60 * myBouton.Ech)}
                    ' The relative widths sum to 1.375, so at Ech 1 Début and Fin get about 16.4
                    ' mm each and the product column about 27.3 mm of the 60 mm.
                    myTable.SetWidths(New Single() {0.375F, 0.375F, 0.625F})
                Case 3
                    myTable = New PdfPTable(4) With {.TotalWidth = Utilities.MillimetersToPoints(60 * myBouton.Ech)}
                    myTable.SetWidths(New Single() {0.23076923F, 0.23076923F, 0.3846154F, 0.3846154F})
                Case 4
                    myTable = New PdfPTable(5) With {.TotalWidth = Utilities.MillimetersToPoints(60 * myBouton.Ech)}
                    myTable.SetWidths(New Single() {0.16666667F, 0.16666667F, 0.2777778F, 0.2777778F, 0.2777778F})
                Case Else
                    myTable = Nothing

            End Select
            If IsNothing(myTable) = False Then
                helvetica.Size = (10 * myBouton.Ech)
                ' The title spans every column, filling the first row.
                Dim cellComplement1j As New PdfPCell(New Phrase(titreTable, helvetica)) With {.Colspan = qteColonnes + 1, .HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER}
                myTable.AddCell(cellComplement1j)

                helvetica.Size = 6.5 * myBouton.Ech
                myTable.AddCell(New PdfPCell(New Phrase(Traduire("Début", False, False, ""), helvetica)))
                myTable.AddCell(New PdfPCell(New Phrase(Traduire("Fin", False, False, ""), helvetica)))

                helvetica.Size = sizeHeader

                ' As in ImprimerTableCI, the level at index 1 supplies at most three product
                ' headers, and each data row must add qteColonnes - 1 product cells to stay
                ' aligned.
                If IsNothing(rationCI.ListeNiveauCINbJours(1)) = False Then
                    For i = 0 To (Math.Min(rationCI.ListeNiveauCINbJours(1).Donnees.ListeProduitCalcul.Count, 3) - 1)
                        myTable.AddCell(New PdfPCell(New Phrase(rationCI.ListeNiveauCINbJours(1).Donnees.ListeProduitCalcul.Item(i).ProduitX.Nom, helvetica)))
                    Next
                End If
                ' hdProgression indexes ListeNiveauCINbJours directly, and the loop stops after
                ' index 4, so exactly five data rows are written.
                Dim hdProgression As Single = 0
                Do
                    Dim rationCINbJour = rationCI.ListeNiveauCINbJours(hdProgression)
                    If IsNothing(rationCINbJour) = False Then
                        Dim cellDebut As New PdfPCell(New Phrase(rationCINbJour.Debut, helvetica)) With {.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT}
                        myTable.AddCell(cellDebut)
                        Dim cellFin As New PdfPCell(New Phrase(rationCINbJour.Fin, helvetica)) With {.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT}
                        myTable.AddCell(cellFin)
                        Dim j As Integer = 0
                        For Each prodCINbJ In rationCINbJour.Donnees.ListeProduitCalcul
                            If j > 2 Then
                                Exit For
                            End If
                            Dim cellule As PdfPCell
                            '**** Il faut prendre les produits CI de l'étape en cours. *****
                            If RationEnCours.Cumul_ci = False Then
                                ' A missing quantity gives an empty cell instead of a number, so
                                ' the row keeps its cell count.
                                If IsNothing(prodCINbJ.Quantite_MB) = False Then
                                    If prodCINbJ.Quantite_MB < 1 Then
                                        cellule = New PdfPCell(New Phrase(Format(prodCINbJ.Quantite_MB, "###0.00"), helvetica))
                                    Else
                                        cellule = New PdfPCell(New Phrase(Format(prodCINbJ.Quantite_MB, "###0.0"), helvetica))
                                    End If
                                Else
                                    cellule = New PdfPCell(New Phrase("", helvetica))
                                End If
                            Else 'En cumulé, on représente la quantité réelle intégrée dans la ration.
                                If IsNothing(prodCINbJ.Quantite_MB) = False Then
                                    ' Cumulated: adds the quantities of all entries in rationCI's
                                    ' cumulated list that share this product code.
                                    Dim prodTotMB As Single = prodCINbJ.Quantite_MB
                                    For Each prodDansRationTot In rationCI.Donnees.ListeProduitCumulee
                                        If prodDansRationTot.Code_produit = prodCINbJ.Code_produit Then
                                            prodTotMB += Val(prodDansRationTot.Quantite_MB)
                                        End If

                                    Next
                                    If prodTotMB < 1 Then
                                        cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.00"), helvetica))
                                    Else
                                        cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.0"), helvetica))
                                    End If
                                Else
                                    cellule = New PdfPCell(New Phrase("", helvetica))
                                End If
                            End If
                            cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                            myTable.AddCell(cellule)
                            j += 1
                        Next
                    Else
                        ' A missing level gets the same fallback as in ImprimerTableCI: zeros, or
                        ' cumulated totals that require enough products at index 1.
                        For j = 0 To qteColonnes - 2
                            Dim cellule As PdfPCell
                            '**** Il faut prendre les produits CI de l'étape en cours. *****
                            If RationEnCours.Cumul_ci = False Then
                                cellule = New PdfPCell(New Phrase(Format(0, "###0.00"), helvetica))
                            Else
                                Dim prodTotMB As Single = 0
                                For Each prodDansRationTot In rationCI.Donnees.ListeProduitCumulee
                                    If IsNothing(rationCI.ListeNiveauCINbJours(1)) = False Then
                                        If prodDansRationTot.Code_produit = rationCI.ListeNiveauCINbJours(1).Donnees.ListeProduitCalcul(j).Code_produit Then
                                            prodTotMB += Val(prodDansRationTot.Quantite_MB)
                                        End If
                                    End If
                                Next
                                If prodTotMB < 1 Then
                                    cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.00"), helvetica))
                                Else
                                    cellule = New PdfPCell(New Phrase(Format(prodTotMB, "###0.0"), helvetica))
                                End If
                            End If

                            cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                            myTable.AddCell(cellule)
                        Next
                    End If
                    hdProgression += 1
                Loop Until hdProgression > 4
                ' Same origin as ImprimerTableCI without nbJours, which is what lets widthRobot
                ' offset that table.
                myTable.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 18), ConvertY(myBouton.Ypos + 16), canvas)
            End If
            ' TotalWidth is 60 mm times Ech in points, about 170.1 at Ech 1. For an unsupported
            ' qteColonnes myTable is Nothing here, so this read throws and the Catch returns 0.
            Return myTable.TotalWidth
        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' A width of 0 is returned after any failure.
            Return 0
        End Try
    End Function
End Module
