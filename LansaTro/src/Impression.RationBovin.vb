' Prints cattle rationing tables onto the shared PDF canvas with iTextSharp. The first and third
' routines read the button's template settings from db.CaracteristiqueModeleBouton: mix quantity,
' reference body weight and weight step. They then ask GestionCalcul for per-weight-class
' coefficients, print the logo header, and build a PdfPTable with a label column, an optional
' per-mix column and up to five weight-class columns centred on the reference weight. The 2020
' routine instead takes a ready-made table from GetTableRationnement over
' RationEnCours.TableauRationnement. All of them use RationEnCours, canvas and the module's
' helvetica fonts, and they log errors without rethrowing.
Imports System.Reflection
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Module Impression

#Region "Declaration"
#End Region

    ''' <summary>
    ''' Draws the ration table for the current ration at the button's position, scaling each feed's
    ''' fresh mass by a per-class coefficient from CalculBilanRationnementLinaire.
    ''' </summary>
    Private Sub ImprimerRationBovin(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Dim XLibere As Single = 0
        Dim YLibere As Single = 0
        Dim coeff_udn As Single
        Dim Tab_Coeff(5) As Single
        ' Tab_Coeff_Udn is passed to CalculBilanRationnementLinaire and read here at indexes 1, 2,
        ' 4 and 5; index 3 is the reference class, which always uses coefficient 1.
        Dim Tab_Coeff_Udn(5) As Single


        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try

            Dim myDonneesModele = RenvoieDonneesModele(noPage, True)
            Dim PV As Single = RationEnCours.CriteresViewModel.criteresProduction.PV

            ' Characteristic 6 is the mix quantity, and 14 and 15 below are the reference weight
            ' and the step. SingleOrDefault throws if several rows match, and the outer Catch then
            ' only logs the error.
            Dim pm = (From car In db.CaracteristiqueModeleBouton
                      Where car.Code_bouton = myBouton.Code_bouton And
                            car.Code_modele = myBouton.Code_modele And
                            car.Code_user = CODE_TECHNICIEN_BASE And
                            car.Code_region_user = CODE_REGION_BASE And
                            car.Code_caracteristique = 6 And
                            car.No_page = noPage
                           Select car.Valeur).SingleOrDefault

            Dim Valeur_pv_min = Val((From car In db.CaracteristiqueModeleBouton
                                     Where car.Code_bouton = myBouton.Code_bouton And
                                           car.Code_modele = myBouton.Code_modele And
                                           car.Code_user = CODE_TECHNICIEN_BASE And
                                           car.Code_region_user = CODE_REGION_BASE And
                                           car.Code_caracteristique = 14 And
                                           car.No_page = noPage
                                          Select car.Valeur).SingleOrDefault)


            Dim Valeur_pv_pas = Val((From car In db.CaracteristiqueModeleBouton
                                     Where car.Code_bouton = myBouton.Code_bouton And
                                           car.Code_modele = myBouton.Code_modele And
                                           car.Code_user = CODE_TECHNICIEN_BASE And
                                           car.Code_region_user = CODE_REGION_BASE And
                                           car.Code_caracteristique = 15 And
                                           car.No_page = noPage
                                          Select car.Valeur).SingleOrDefault)

            ' The routine stops only when both settings are zero. With min 0 and step 100 it
            ' continues, and the classes work out to -200, -100, 0, 100 and 200, so only the last
            ' two are kept.
            If Valeur_pv_min = 0 And Valeur_pv_pas = 0 Then
                MsgBox(Traduire("Erreur dans le modèle, poids ref. et pas non renseignés !", False))
                Exit Sub
            End If

            ' A failed calculation stops before anything is printed, including the logo.
            If Not GestionCalcul.CalculBilanRationnementLinaire(RationEnCours, Valeur_pv_min, Valeur_pv_pas, pm, XLibere, YLibere, Tab_Coeff_Udn) Then Exit Sub

            ' The logo is drawn before the table, so later exits or errors leave the header on the
            ' page without a table.
            ImprimerLogo(myBouton, Traduire("RATIONNEMENT ", False) & RationEnCours.ProductionX.Nom)

            Try
                Dim colCount, i, j As Integer
                colCount = 0
                ' Class NoPv has weight min + (NoPv-3)*step, and a class is counted only if that
                ' weight is positive and PV is non-zero. For example, min 80 and step 50 give -20,
                ' 30, 80, 130 and 180, so four classes. Adding label and per-mix gives 6, or 5
                ' when pm is zero.
                For NoPv As Integer = 1 To 5
                    If Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas > 0 And Not PV = 0 Then
                        colCount = colCount + 1
                    End If
                Next
                colCount = colCount + 2
                If Val(pm) = 0 Then
                    colCount = colCount - 1
                End If

                Dim table As PdfPTable
                ' Width is 18 mm per column plus 36 mm, scaled by Ech: 2 columns give 72 mm and 7
                ' give 162 mm. The first column takes three shares and the others one each.
                Select Case colCount
                    Case 2
                        table = New PdfPTable(2)
                        table.TotalWidth = iTextSharp.text.Utilities.MillimetersToPoints(72 * myBouton.Ech)
                        table.SetWidths({3, 1})
                    Case 3
                        table = New PdfPTable(3)
                        table.TotalWidth = iTextSharp.text.Utilities.MillimetersToPoints(90 * myBouton.Ech)
                        table.SetWidths({3, 1, 1})
                    Case 4
                        table = New PdfPTable(4)
                        table.TotalWidth = iTextSharp.text.Utilities.MillimetersToPoints(108 * myBouton.Ech)
                        table.SetWidths({3, 1, 1, 1})
                    Case 5
                        table = New PdfPTable(5)
                        table.TotalWidth = iTextSharp.text.Utilities.MillimetersToPoints(126 * myBouton.Ech)
                        table.SetWidths({3, 1, 1, 1, 1})
                    Case 6
                        table = New PdfPTable(6)
                        table.TotalWidth = iTextSharp.text.Utilities.MillimetersToPoints(144 * myBouton.Ech)
                        table.SetWidths({3, 1, 1, 1, 1, 1})
                    Case 7
                        table = New PdfPTable(7)
                        table.TotalWidth = iTextSharp.text.Utilities.MillimetersToPoints(162 * myBouton.Ech)
                        table.SetWidths({3, 1, 1, 1, 1, 1, 1})
                    ' A count of 1 happens when PV is zero and pm is empty. It leaves without
                    ' drawing a table, after the logo is already printed.
                    Case Else
                        Exit Sub
                End Select
                ' The shared fonts are resized in place, so later drawing with them keeps this
                ' size until changed again.
                helveticaBold.Size = 8 * myBouton.Ech
                table.AddCell(New PdfPCell(New Phrase(Traduire("Composition en kg MB", False), helveticaBold)))
                If Val(pm) > 0 Then
                    table.AddCell(New PdfPCell(New Phrase(Traduire("Par mélange", False), helveticaBold)))
                End If
                ' Class headers must use the same positive-weight and non-zero-PV test as the
                ' column count and the data rows, or cells shift into the wrong columns.
                For NoPv As Integer = 1 To 5
                    If Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas > 0 And Not PV = 0 Then
                        table.AddCell(New PdfPCell(New Phrase(Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas & Traduire(" kgPV", False), helveticaBold)))
                    End If
                Next
                Dim total_produit_mb As Single = 0
                Dim total_produit_ms As Single = 0

                ' The ration's total fresh (MB) and dry (MS) mass are the denominators for the
                ' per-mix share and the dry-matter ratio below.
                For Each enreg In myDonneesModele.ListeProduitCumulee
                    total_produit_mb = total_produit_mb + Val(enreg.Quantite_MB)
                    total_produit_ms = total_produit_ms + Val(enreg.Quantite_MS)
                Next

                helvetica.Size = 8 * myBouton.Ech

                Dim Tab_TotalParNoPV(5) As Single
                Dim cell As PdfPCell
                i = 0
                For Each produit In myDonneesModele.ListeProduitCumulee
                    table.AddCell(New PdfPCell(New Phrase(produit.ProduitX.Nom, helvetica)))
                    If Val(pm) <> 0 Then
                        ' Per-mix amount is the feed's share of total MB times pm. For example, 10
                        ' of 40 kg with pm 800 gives 200.0. Category 8 and amounts under 1 get two
                        ' decimals so small quantities do not round to zero.
                        If produit.ProduitX.Code_categorie = 8 Or (Val(produit.Quantite_MB) / total_produit_mb * pm < 1) Then
                            cell = New PdfPCell(New Phrase(Format(Val(produit.Quantite_MB) / total_produit_mb * pm, "###0.00"), helvetica))
                        Else
                            cell = New PdfPCell(New Phrase(Format(Val(produit.Quantite_MB) / total_produit_mb * pm, "###0.0"), helvetica))
                        End If
                        cell.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        table.AddCell(cell)
                    End If
                    Select Case produit.ProduitX.Code_categorie
                        Case 1, 2
                            i = i + 1
                        Case 6, 7
                            i = i + 1
                    End Select
                    ' Produces one cell per kept class in the same order as the headers. Each cell
                    ' is the feed's MB times the class coefficient, and the value is also added to
                    ' that class's total.
                    For NoPv As Integer = 1 To 5
                        If Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas > 0 Then
                            If Not PV = 0 Then
                                ' Class 3 is the reference weight itself, so its amounts are the
                                ' ration as entered.
                                If NoPv = 3 Then
                                    coeff_udn = 1
                                Else
                                    coeff_udn = Tab_Coeff_Udn(NoPv)
                                End If
                                Dim val_production_udn As Single = coeff_udn * Val(produit.Quantite_MB)
                                Tab_TotalParNoPV(NoPv) = Val(Tab_TotalParNoPV(NoPv)) + val_production_udn
                                cell = New PdfPCell(New Phrase(Arrondi(val_production_udn), helvetica))
                                cell.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                                table.AddCell(cell)
                            End If
                        End If
                    Next
                Next

                ' The Total MB row shows pm in the per-mix column and the summed scaled amounts
                ' per class.
                table.AddCell(New PdfPCell(New Phrase(Traduire("Total MB", False), helveticaBold)))
                If Val(pm) > 0 Then
                    cell = New PdfPCell(New Phrase(Format(Val(pm), "###0.00"), helvetica))
                    cell.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    table.AddCell(cell)
                End If
                For NoPv As Integer = 1 To 5
                    If Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas > 0 Then
                        If Not PV = 0 Then
                            cell = New PdfPCell(New Phrase(Arrondi(Tab_TotalParNoPV(NoPv)), helvetica))
                            cell.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            table.AddCell(cell)
                        End If
                    End If
                Next
                table.AddCell(New PdfPCell(New Phrase(Traduire("Total MS", False), helveticaBold)))
                If Val(pm) > 0 Then
                    ' Per-mix dry matter is the ration's MS/MB ratio times pm. For example, 20/40
                    ' with pm 800 gives 400.00.
                    cell = New PdfPCell(New Phrase(Format(total_produit_ms / total_produit_mb * Val(pm), "###0.00"), helvetica))
                    cell.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    table.AddCell(cell)
                End If
                ' Per-class dry matter applies the whole ration's MS/MB ratio to the class's MB
                ' total, so a class total of 38 kg at ratio 0.5 shows 19.
                Dim coeffms = total_produit_ms / total_produit_mb
                For NoPv As Integer = 1 To 5
                    If Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas > 0 Then
                        If Not PV = 0 Then
                            cell = New PdfPCell(New Phrase(Arrondi(Tab_TotalParNoPV(NoPv) * coeffms), helvetica))
                            cell.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            table.AddCell(cell)
                        End If
                    End If
                Next
                ' Rows are drawn directly on the canvas, 15 and 16 units right of and below the
                ' button origin, through ConvertX/ConvertY.
                table.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 15), ConvertY(myBouton.Ypos + 16), canvas)
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            End Try
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the rationing table from results already stored on the current ration, with no
    ''' template settings or coefficient calculation.
    ''' </summary>
    Private Sub ImprimerRationBovin2020(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Without a computed rationing table or its balance list nothing is printed, not even
            ' the logo.
            If IsNothing(RationEnCours.TableauRationnement) OrElse IsNothing(RationEnCours.TableauRationnement.ListeBilan) Then Exit Sub
            Dim myDonneesModele = RenvoieDonneesModele(noPage, True)
            Dim PV As Single = RationEnCours.CriteresViewModel.criteresProduction.PV

            ImprimerLogo(myBouton, Traduire("RATIONNEMENT ", False) & RationEnCours.ProductionX.Nom)

            Try
                Dim table = GetTableRationnement(RationEnCours.TableauRationnement, RationEnCours.TableauRationnement.ListeBilan)
                ' This layout sits 5 units from the button's left edge, against 15 for the other
                ' two tables.
                table.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 5), ConvertY(myBouton.Ypos + 16), canvas)
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            End Try
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the heifer ration table like ImprimerRationBovin: one row per feed, a per-mix column
    ''' when a mix quantity is set, and one column per body-weight class around the reference
    ''' weight. Each feed is scaled for a class by the factor CalculBilanRationnement gives its kind:
    ''' forages, the 8/9/11 group, or the first or second concentrate; other feeds keep their amount.
    ''' </summary>
    Private Sub ImprimerRationGenisses(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim myDonneesModele = RenvoieDonneesModele(noPage, True)
            ' Returns the raw Valeur of one characteristic for this button, model and page under
            ' the base technician and region; SingleOrDefault throws on several matches.
            Dim lireCaracteristique = Function(codeCaracteristique As Integer) (From car In db.CaracteristiqueModeleBouton
                                                                                Where car.Code_bouton = myBouton.Code_bouton And
                                                                                      car.Code_modele = myBouton.Code_modele And
                                                                                      car.Code_user = CODE_TECHNICIEN_BASE And
                                                                                      car.Code_region_user = CODE_REGION_BASE And
                                                                                      car.Code_caracteristique = codeCaracteristique And
                                                                                      car.No_page = noPage
                                                                                Select car.Valeur).SingleOrDefault
            Dim pm = lireCaracteristique(6)
            Dim Valeur_pv_min = Val(lireCaracteristique(14))
            Dim Valeur_pv_pas = Val(lireCaracteristique(15))
            If Valeur_pv_min = 0 And Valeur_pv_pas = 0 Then
                MsgBox(Traduire("Erreur dans le modèle, poids ref. et pas non renseignés !", False))
                Exit Sub
            End If

            Dim msti, mbti As Single
            Dim multMSFI(5), multMSMALI(5), multMSCI(2, 5) As Single
            ' Coefficient arrays use indexes 1 to 5 for the weight classes. multMSCI's first index
            ' is the concentrate's rank, 1 or 2. msti and mbti are filled by the call but not
            ' printed.
            If Not GestionCalcul.CalculBilanRationnement(RationEnCours, Valeur_pv_min, Valeur_pv_pas, Val(pm), msti, mbti, multMSFI, multMSMALI, multMSCI) Then Exit Sub

            ImprimerLogo(myBouton, Traduire("RATIONNEMENT ", False) & RationEnCours.ProductionX.Nom)

            ' Unlike ImprimerRationBovin, PV is not checked here, so classes depend only on a
            ' positive weight. Headers, rows and totals all iterate this list so the columns stay
            ' aligned.
            Dim classes As New List(Of Integer)
            For NoPv As Integer = 1 To 5
                If Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas > 0 Then classes.Add(NoPv)
            Next
            ' Label column, plus per-mix when pm is positive, plus one per class. Three classes
            ' with a mix give 5 columns and a width of 18*7 = 126 mm before Ech.
            Dim colCount As Integer = classes.Count + If(Val(pm) > 0, 2, 1)
            Dim table As New PdfPTable(colCount)
            table.TotalWidth = iTextSharp.text.Utilities.MillimetersToPoints(18 * (colCount + 2) * myBouton.Ech)
            ' Builds widths {3, 1, 1, ...}: three shares for the feed name and one for each number
            ' column.
            table.SetWidths((New Single() {3}).Concat(Enumerable.Repeat(1.0F, colCount - 1)).ToArray)

            helveticaBold.Size = 8 * myBouton.Ech
            helvetica.Size = 8 * myBouton.Ech
            table.AddCell(New PdfPCell(New Phrase(Traduire("Composition en kg MB", False), helveticaBold)))
            If Val(pm) > 0 Then table.AddCell(New PdfPCell(New Phrase(Traduire("Par mélange", False), helveticaBold)))
            For Each NoPv In classes
                table.AddCell(New PdfPCell(New Phrase(Valeur_pv_min + (NoPv - 3) * Valeur_pv_pas & Traduire(" kgPV", False), helveticaBold)))
            Next

            Dim total_produit_mb As Single = 0
            Dim total_produit_ms As Single = 0
            For Each enreg In myDonneesModele.ListeProduitCumulee
                total_produit_mb += Val(enreg.Quantite_MB)
                total_produit_ms += Val(enreg.Quantite_MS)
            Next

            Dim totalMB(5), totalMS(5) As Single
            Dim numeroConcentre As Integer = 0
            ' Adds a right-aligned numeric cell to the current table, as every value column uses.
            Dim ajouterValeur = Sub(valeur As String)
                                    Dim cellule As New PdfPCell(New Phrase(valeur, helvetica))
                                    cellule.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                                    table.AddCell(cellule)
                                End Sub
            For Each produit In myDonneesModele.ListeProduitCumulee
                table.AddCell(New PdfPCell(New Phrase(produit.ProduitX.Nom, helvetica)))
                ' Unlike ImprimerRationBovin, only category 8 gets two decimals; small amounts in
                ' other categories still show one decimal.
                If Val(pm) > 0 Then ajouterValeur(Format(Val(produit.Quantite_MB) / total_produit_mb * pm, If(produit.ProduitX.Code_categorie = 8, "###0.00", "###0.0")))
                Dim categorie As Integer = produit.ProduitX.Code_categorie
                ' Concentrates are ranked in list order before the class loop, so the first uses
                ' multMSCI row 1, the second row 2, and a third or later keeps coefficient 1.
                If {1, 2, 6, 7}.Contains(categorie) Then numeroConcentre += 1
                For Each NoPv In classes
                    Dim coeff As Single = 1
                    ' Forage categories 3, 4, 5 and 10 use multMSFI, 8, 9 and 11 use multMSMALI,
                    ' and concentrates use their rank's row. Any other category stays at 1, as
                    ' stated in the summary.
                    Select Case categorie
                        Case 3, 4, 5, 10
                            coeff = multMSFI(NoPv)
                        Case 8, 9, 11
                            coeff = multMSMALI(NoPv)
                        Case 1, 2, 6, 7
                            If numeroConcentre <= 2 Then coeff = multMSCI(numeroConcentre, NoPv)
                    End Select
                    ' MB and MS are both scaled by the feed's own coefficient, so class dry matter
                    ' follows each feed's share rather than the overall ratio used by
                    ' ImprimerRationBovin.
                    totalMB(NoPv) += coeff * Val(produit.Quantite_MB)
                    totalMS(NoPv) += coeff * Val(produit.Quantite_MS)
                    ajouterValeur(Arrondi(coeff * Val(produit.Quantite_MB)))
                Next
            Next

            table.AddCell(New PdfPCell(New Phrase(Traduire("Total MB", False), helveticaBold)))
            If Val(pm) > 0 Then ajouterValeur(Format(Val(pm), "###0.00"))
            For Each NoPv In classes
                ajouterValeur(Arrondi(totalMB(NoPv)))
            Next
            ' The per-mix MS uses the whole ration's MS/MB ratio times pm, while class columns
            ' print the summed scaled MS.
            table.AddCell(New PdfPCell(New Phrase(Traduire("Total MS", False), helveticaBold)))
            If Val(pm) > 0 Then ajouterValeur(Format(total_produit_ms / total_produit_mb * Val(pm), "###0.00"))
            For Each NoPv In classes
                ajouterValeur(Arrondi(totalMS(NoPv)))
            Next
            ' The position matches ImprimerRationBovin: 15 and 16 units from the button origin on
            ' the shared canvas.
            table.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 15), ConvertY(myBouton.Ypos + 16), canvas)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

End Module
