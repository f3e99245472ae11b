' Draws a "common ration" table for one button and one page onto the PDF canvas. It reads two
' per-page settings for the button (characteristics 6 and 18) and the herd head count for the
' breeder's workshop. It then builds an iTextSharp table from the cumulated products of
' calculation step 4.5, with a label column, an optional per-mixture column, a per-animal column
' and an optional herd column, followed by "Total MB" and "Total MS" rows. The table is written at
' the button position. When characteristic 18 is set, the button position is moved past the table
' and ImprimerAnalyse prints the analysis there.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.exceptions
Imports Ionic.Zip
Imports System.Data.Linq.SqlClient


Partial Module Impression


    ' Fonction commune à toutes les voies
    Private Sub ImprimerRationCommune(myBouton As ModeleBouton, noPage As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Any exception raised while querying, building or writing is caught and logged at the end
        ' and not rethrown, so anything drawn before the failure stays on the canvas.
        Try

            ' Numéro de l'étape correspondant à la page à imprimer
            Dim codeEtape As Single
            ' Pages 0, 1 and 2 map to the model's three page step codes; any other page number
            ' leaves codeEtape at 0.
            If noPage = 0 Then
                codeEtape = RationEnCours.ModeleX.Code_etape_page1
            End If
            If noPage = 1 Then
                codeEtape = RationEnCours.ModeleX.Code_etape_page2
            End If
            If noPage = 2 Then
                codeEtape = RationEnCours.ModeleX.Code_etape_page3
            End If

            ' Récupère les caractéristiques
            Dim NbJourX As String = (From car As CaracteristiqueModeleBouton In db.CaracteristiqueModeleBouton _
                                            Where car.Code_bouton = myBouton.Code_bouton _
                                            And car.Code_modele = myBouton.Code_modele _
                                            And car.Code_user = CODE_TECHNICIEN_BASE _
                                            And car.Code_region_user = CODE_REGION_BASE _
                                            And car.Code_caracteristique = 6 _
                                            And car.No_page = noPage _
                                            Select car.Valeur).SingleOrDefault

            ' Like the characteristic 6 query above, this reads the value stored for the base
            ' technician and region on this button, model and page. SingleOrDefault yields Nothing
            ' when no row exists, which Val turns into 0, and it throws when several rows match.
            Dim LigneAnalyseX As String = (From car As CaracteristiqueModeleBouton In db.CaracteristiqueModeleBouton _
                                            Where car.Code_bouton = myBouton.Code_bouton _
                                            And car.Code_modele = myBouton.Code_modele _
                                            And car.Code_user = CODE_TECHNICIEN_BASE _
                                            And car.Code_region_user = CODE_REGION_BASE _
                                            And car.Code_caracteristique = 18 _
                                            And car.No_page = noPage _
                                            Select car.Valeur).SingleOrDefault

            ' A head count of 0 drops the herd column and every herd cell below.
            Dim NbTetes As Integer = RenvoieNbTetesAtelierEleveur(RationEnCours.Code_eleveur, _
                                                RationEnCours.ProductionX.Code_atelier)

            ' Imprime le titre
            canvas.SetFontAndSize(bf_helv_bold_italic, 14 * myBouton.Ech)
            Dim hauteur As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(TraitementChaines.Traduire("RATION COMMUNE", False, False, ""), True))
            ' The title is the translated "RATION COMMUNE" text, passed to ImprimerLogo.
            ImprimerLogo(myBouton, TraitementChaines.Traduire("RATION COMMUNE", False, False, ""), 0, True)

            ' Récupère l'étape de calcul 4.5
            Dim etape As EtapeCalcul = (From rat As EtapeCalcul In RationEnCours.ListeEtapesCalcul Where (rat.Numero = 4.5) _
                                        Select rat).SingleOrDefault

            ' Créé la table
            Dim table As PdfPTable
            ' ld holds relative column widths for SetWidths.
            Dim ld() As Single

            ' listeLigne counts table columns, not rows: the label and per-animal columns are
            ' always present, plus one for the per-mixture quantity when NbJourX is positive, plus
            ' one for the herd when NbTetes is nonzero. For example, NbJourX "1000" and 40 heads
            ' give 4.
            Dim listeLigne As Integer = 2
            If Val(NbJourX) > 0 Then
                listeLigne = listeLigne + 1
            End If
            If NbTetes <> 0 Then
                listeLigne = listeLigne + 1
            End If

            ' Each layout keeps a 48 mm label column and 18 mm value columns, so the total is 48 +
            ' 18 × (listeLigne − 1) mm. The ratios are those widths over the total: 48/66 ≈ 0.727
            ' and 18/66 ≈ 0.273, 48/84 ≈ 0.571, 48/102 ≈ 0.471 and 18/102 ≈ 0.176.
            Select Case listeLigne
                Case 2
                    table = New PdfPTable(2)
                    table.TotalWidth = Utilities.MillimetersToPoints(66)
                    ReDim ld(1)
                    ld(0) = 0.72727275
                    ld(1) = 0.27272728
                    table.SetWidths(ld)
                Case 3
                    table = New PdfPTable(3)
                    table.TotalWidth = Utilities.MillimetersToPoints(84)
                    ReDim ld(2)
                    ld(0) = 0.5714286
                    ld(1) = 0.21428572
                    ld(2) = 0.21428572
                    table.SetWidths(ld)
                Case 4
                    table = New PdfPTable(4)
                    table.TotalWidth = Utilities.MillimetersToPoints(102)
                    ReDim ld(3)
                    ld(0) = 0.47058824
                    ld(1) = 0.1764706
                    ld(2) = 0.1764706
                    ld(3) = 0.1764706
                    table.SetWidths(ld)
                ' listeLigne can only be 2, 3 or 4 here, so this branch is not reached.
                Case Else
                    table = Nothing
            End Select

            ' MBTotalBase is the per-animal MB sum over all cumulated products. It is the
            ' denominator for every per-mixture figure below.
            Dim MBTotalBase As Single = 0
            For Each produit In etape.Donnees.ListeProduitCumulee
                MBTotalBase = MBTotalBase + Val(produit.Quantite_MB)
            Next

            ' Font sizes scale with the button's Ech factor.
            helveticaBold.Size = 7.8 * myBouton.Ech
            'ajoute la première ligne
            table.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Composition en kg MB", False, False, ""), helveticaBold)))

            ' Imprime les satellites par mélange
            If Val(NbJourX) > 0 Then
                ' Header cells must follow the same order as the data cells added per product:
                ' name, per mixture, per animal, herd. Otherwise the values shift into the wrong
                ' columns.
                table.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Par mélange", False, False, ""), helveticaBold)))
                table.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Par animal", False, False, ""), helveticaBold)))
            Else
                table.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Par animal", False, False, ""), helveticaBold)))
            End If
            If NbTetes <> 0 Then
                ' The herd header shows the head count followed by the translated " anx" suffix.
                table.AddCell(New PdfPCell(New Phrase(NbTetes & TraitementChaines.Traduire(" anx", False, False, ""), helveticaBold)))
            End If

            helvetica.Size = 8 * myBouton.Ech
            Dim total_MS As Single = 0
            For Each produit In etape.Donnees.ListeProduitCumulee
                ' The number of decimals comes from the product's category. Two decimals, for
                ' example, give the format "###0.00", which prints 3.456 as "3.46".
                Dim nb_decimal_categorie As Integer = produit.ProduitX.CategorieX.Nb_decimales
                Dim decimal_format As String = New String("0"c, nb_decimal_categorie)
                table.AddCell(New PdfPCell(New Phrase(produit.ProduitX.Nom, helvetica)))
                If Val(NbJourX) <> 0 Then
                    ' Per-mixture quantity is the product's share of the total MB times NbJourX.
                    ' For example, 5 kg of a 20 kg ration with NbJourX 1000 prints 250.
                    Dim p1 As New PdfPCell(New Phrase(Format(Val(produit.Quantite_MB) / MBTotalBase * Val(NbJourX), ("###0." & decimal_format)), helvetica))
                    p1.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    table.AddCell(p1)
                End If

                Dim p2 As New PdfPCell(New Phrase(Format(Val(produit.Quantite_MB), ("###0." & decimal_format)), helvetica))
                p2.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                table.AddCell(p2)

                If NbTetes <> 0 Then
                    ' The herd quantity is the per-animal quantity multiplied by the head count,
                    ' so 5 kg for 40 heads prints 200.
                    Dim p3 As New PdfPCell(New Phrase(Format(Val(produit.Quantite_MB) * NbTetes, ("###0." & decimal_format)), helvetica))
                    p3.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    table.AddCell(p3)
                End If

                ' The MS quantities are only summed here, for the Total MS row; they are not shown
                ' per product.
                total_MS = total_MS + Val(produit.Quantite_MS)
            Next

            ' ajoute la ligne de total
            table.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Total MB", False, False, ""), helveticaBold)))
            ' Au total imprime la qte du troupeau
            If Val(NbJourX) > 0 Then
                Dim p1 As PdfPCell
                ' Total cells ignore the category decimals: values below 1 get two decimals and
                ' others get one. For example, 0.456 prints "0.46" and 12.34 prints "12.3".
                If Val(NbJourX) < 1 Then
                    p1 = New PdfPCell(New Phrase(Format(Val(NbJourX), "###0.00"), helvetica))
                Else
                    p1 = New PdfPCell(New Phrase(Format(Val(NbJourX), "###0.0"), helvetica))
                End If
                p1.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                table.AddCell(p1)
            End If

            Dim cellTotalMB As PdfPCell
            If MBTotalBase < 1 Then
                cellTotalMB = New PdfPCell(New Phrase(Format(MBTotalBase, "###0.00"), helvetica))
            Else
                cellTotalMB = New PdfPCell(New Phrase(Format(MBTotalBase, "###0.0"), helvetica))
            End If
            cellTotalMB.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            table.AddCell(cellTotalMB)

            If NbTetes <> 0 Then
                Dim p3 As PdfPCell
                ' The herd total is the per-animal MB total times the head count, with the same
                ' one-or-two-decimal rule.
                If MBTotalBase * NbTetes < 1 Then
                    p3 = New PdfPCell(New Phrase(Format(MBTotalBase * NbTetes, "###0.00"), helvetica))
                Else
                    p3 = New PdfPCell(New Phrase(Format(MBTotalBase * NbTetes, "###0.0"), helvetica))
                End If
                p3.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                table.AddCell(p3)
            End If

            table.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Total MS", False, False, ""), helveticaBold)))
            If Val(NbJourX) > 0 Then
                Dim p1 As PdfPCell
                ' The per-mixture MS total uses the same NbJourX / MBTotalBase scaling as the
                ' product rows. For example, total_MS 8, MBTotalBase 20 and NbJourX 1000 give 400.
                If total_MS / MBTotalBase * Val(NbJourX) < 1 Then
                    p1 = New PdfPCell(New Phrase(Format(total_MS / MBTotalBase * Val(NbJourX), "###0.00"), helvetica))
                Else
                    p1 = New PdfPCell(New Phrase(Format(total_MS / MBTotalBase * Val(NbJourX), "###0.0"), helvetica))
                End If
                p1.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                table.AddCell(p1)
            End If

            Dim cellTotalMS As PdfPCell
            If total_MS < 1 Then
                cellTotalMS = New PdfPCell(New Phrase(Format(total_MS, "###0.00"), helvetica))
            Else
                cellTotalMS = New PdfPCell(New Phrase(Format(total_MS, "###0.0"), helvetica))
            End If
            cellTotalMS.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            table.AddCell(cellTotalMS)

            If NbTetes <> 0 Then
                Dim p3 As PdfPCell
                ' The herd MS total multiplies the per-animal MS total by the head count.
                If total_MS * NbTetes < 1 Then
                    p3 = New PdfPCell(New Phrase(Format(total_MS * NbTetes, "###0.00"), helvetica))
                Else
                    p3 = New PdfPCell(New Phrase(Format(total_MS * NbTetes, "###0.0"), helvetica))
                End If
                p3.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                table.AddCell(p3)
            End If

            ' Imprime le tableau
            table.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 15), ConvertY(myBouton.Ypos + 16), canvas)

            ' Ajoute l'analyse si remplie dans la config
            If Val(LigneAnalyseX) <> 0 Then
                ' The table is drawn at Xpos + 15 and is 48 + 18 × (listeLigne − 1) mm wide, so
                ' this places the analysis 15 mm to the right of the table's edge. With three
                ' columns, for example, the new Xpos is the old one plus 114. Adding 16 to Ypos
                ' aligns the analysis with the table's top.
                myBouton.Xpos = myBouton.Xpos + 48 + (18 * (listeLigne - 1)) + 30
                myBouton.Ypos = myBouton.Ypos + 16
                ImprimerAnalyse(myBouton, noPage, False)
            End If
        Catch ex As Exception
            ' The error is logged with the method name and swallowed, so the caller continues
            ' printing the rest of the page.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try


    End Sub

End Module
