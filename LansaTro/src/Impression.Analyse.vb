' Prints the "analyse" block of the current ration onto the PDF canvas as a two-column table of
' nutrient name and value per kg of dry matter, placed at the button's position. It picks the
' calculation step for the requested page, reads per-button display settings from the database,
' can print a title header with a reference weight or age first, then fills the table with
' filtered and sorted nutrients. Amino acids and price rows are appended last. Any exception is
' logged and the page is left as drawn so far.
Imports System.Reflection
Imports System.Data.SqlServerCe

Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Windows.Controls


Partial Module Impression

#Region "Impression analyse ration"
    Private Sub ImprimerAnalyse(myBouton As ModeleBouton, noPage As Integer, seule As Boolean)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' The live weight is the default reference weight for atelier 3. For production 13 it
            ' is also turned into a heifer age in months by the growth chart, and that age is the
            ' default reference age.
            Dim poids As Single = RationEnCours.CriteresViewModel.criteresProduction.PV
            Dim moisGenissePoids As Single = 0
            If RationEnCours.Code_production = 13 Then
                moisGenissePoids = AbaqueCroissanceViewModel.RenvoieMoisGenissePoids(RationEnCours.Code_niveau, poids)
            End If


            '*** Variables placées à blanc (écoulement non classique sur page deux ou trois ) ****
            Dim etape As Integer
            ' Pages 0 to 2 map to the model's step code for that page. Any other page number
            ' leaves etape at 0.
            If noPage = 0 Then etape = RationEnCours.ModeleX.Code_etape_page1
            If noPage = 1 Then etape = RationEnCours.ModeleX.Code_etape_page2
            If noPage = 2 Then etape = RationEnCours.ModeleX.Code_etape_page3

            ' If no step matches, or the matched step code is above 9, the step whose Numero is
            ' 4.5 is used instead. SingleOrDefault throws on duplicates, which lands in the Catch.
            Dim etapeNumero As EtapeCalcul = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Code_etape_calcul = etape Select rat).SingleOrDefault()
            If IsNothing(etapeNumero) OrElse etapeNumero.Code_etape_calcul > 9 Then
                etapeNumero = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Numero = 4.5 Select rat).SingleOrDefault()
            End If

            '***Contrôle si la variable caractéristique "Afficher prix" était tapée sur contrôle budget/page 1***
            Dim affichePrix As String = ((From car In db.CaracteristiqueModeleBouton Where car.Code_bouton = myBouton.Code_bouton And car.Code_modele = myBouton.Code_modele And car.Code_user = CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 17 And car.No_page = noPage Select car.Valeur).SingleOrDefault())
            If IsNothing(affichePrix) Then affichePrix = False

            ' Fonts are shared fields, so their sizes are reset here to the button's scale before
            ' any cell is built.
            helvetica.Size = 8 * myBouton.Ech

            Dim nbColonnes As Integer = 1

            If RationEnCours.Code_production = 13 OrElse RationEnCours.Code_production = 20 OrElse RationEnCours.Code_production = 22 OrElse RationEnCours.Code_production = 24 OrElse RationEnCours.Code_production = 26 OrElse RationEnCours.Code_production = 28 OrElse RationEnCours.Code_production = 52 Then
                ' The title and reference line are printed only when the block stands alone. The
                ' block is then shifted by 15 and 16 units so the table sits below the header.
                If seule Then
                    ImprimerLogo(myBouton, TraitementChaines.Traduire("ANALYSE RATION ", False, False, "") & RationEnCours.ProductionX.Nom, 0, True)
                    canvas.SetFontAndSize(bf_helv, 8 * myBouton.Ech)
                    Dim texte As String
                    If RationEnCours.ProductionX.Code_atelier = 3 Then 'Ruminants salons
                        ' Characteristic 14 overrides the reference weight. Otherwise CInt rounds
                        ' the live weight, e.g. 612.6 gives "613".
                        Dim poidsRef As String = (From car In db.CaracteristiqueModeleBouton Where car.Code_bouton = myBouton.Code_bouton And car.Code_modele = myBouton.Code_modele And car.Code_user = CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 14 And car.No_page = noPage Select car.Valeur).SingleOrDefault()
                        If IsNothing(poidsRef) Then poidsRef = CInt(poids)
                        texte = TraitementChaines.Traduire("Poids vif référence : ", False, False, "") & poidsRef & " kg"
                    Else
                        Dim ageRef As String = (From car In db.CaracteristiqueModeleBouton Where car.Code_bouton = myBouton.Code_bouton And car.Code_modele = myBouton.Code_modele And car.Code_user = CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 7 And car.No_page = noPage Select car.Valeur).SingleOrDefault()
                        If IsNothing(ageRef) Then ageRef = CInt(moisGenissePoids)
                        texte = TraitementChaines.Traduire("Age référence : ", False, False, "") & ageRef & TraitementChaines.Traduire(" mois", False, False, "")
                    End If
                    ' The font size is converted from points to millimetres so the reference text
                    ' is placed one text line lower than the offset alone.
                    Dim pointsDist As Single = Utilities.PointsToMillimeters(8 * myBouton.Ech)
                    AddTextAligned(0, texte, ConvertX(myBouton.Xpos + 25 * myBouton.Ech), ConvertY(myBouton.Ypos + 11 * myBouton.Ech + pointsDist), 0)
                    myBouton.Xpos += 15
                    myBouton.Ypos += 16
                End If
            End If
            ' True when the page has no amino-acid curve. In that case amino acids 20 and 21 are
            ' printed as rows at the end of the table.
            Dim courbeAcidesAminees As Boolean = (Not CourbeAcidesAminesPresenteSurPage(noPage))

            Dim nbEtapeNutriments As Integer = etapeNumero.Donnees.ListeNutrimentsEtapeEnCours.Count

            Dim tableau As PdfPTable
            Select Case nbColonnes
                Case 1
                    ' The widths 8/11 and 3/11 of 66 mm give about 48 mm for the name and 18 mm
                    ' for the value.
                    tableau = New PdfPTable(2) With {.TotalWidth = Utilities.MillimetersToPoints(66)}
                    tableau.SetWidths({0.72727275F, 0.27272728F})
                Case 2
                    tableau = New PdfPTable(3) With {.TotalWidth = Utilities.MillimetersToPoints(84)}
                    tableau.SetWidths({0.5714286F, 0.21428572F, 0.21428572F})
                Case Else
                    tableau = Nothing
            End Select

            helveticaBold.Size = 7.8 * myBouton.Ech

            tableau.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("ANALYSE", False, False, ""), helveticaBold)))

            tableau.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("/kg MS", False, False, ""), helveticaBold)))
            If nbColonnes = 2 Then tableau.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Apports/j", False, False, ""), helveticaBold)))

            ' The row budget starts at 15 and each extra row type takes its space back. Example:
            ' with amino acids, production 13 and the price shown, 15-2-2-1 = 10, so the loop
            ' below prints at most 9 nutrient rows.
            Dim nbElements As Integer
            nbElements = 15
            If courbeAcidesAminees = True Then nbElements -= 2
            If RationEnCours.Code_production = 13 Or RationEnCours.ProductionX.Code_atelier = 3 Then nbElements -= 2 '27OCT2014 Vache Laitière => les UFL et UFL/kg ne sont pas rapportés afin de gagner de la visibilité
            If CBool(affichePrix) Then nbElements -= 1

            Dim compteur As Integer = 0
            Dim listeNutrAAfficher As List(Of NutrimentCalcul) = etapeNumero.Donnees.ListeNutrimentsEtapeEnCours
            ' The list is adjusted by the ration and then sorted on the nutrient's display order,
            ' so rows follow Ordre_affichage.
            RationEnCours.ChangerOrdreAffichageIdealSystem(listeNutrAAfficher)

            Dim listeNutriments As List(Of NutrimentCalcul) = (From emp In listeNutrAAfficher Order By emp.NutrimentX.Ordre_affichage Select emp).ToList
            For Each nutriment In listeNutriments
                ' Codes 1, 12, 20, 21, 23, 98 and 99 are never listed here, so amino acids 20 and
                ' 21 cannot appear twice. Code 11 is skipped for ateliers 1, 4, 5, 6 and 7. A
                ' nutrient also needs to be visible, marked for display and not obsolete.
                If compteur < (nbElements - 1) And Not {1, 12, 20, 21, 23, 98, 99}.Contains(nutriment.Code_nutriment) _
                    And Not (nutriment.Code_nutriment = 11 And {1, 4, 5, 6, 7}.Contains(RationEnCours.ProductionX.Code_atelier)) _
                    And nutriment.Etat.Visible = Windows.Visibility.Visible _
                    And nutriment.NutrimentX.Affiche _
                    And (Not nutriment.NutrimentX.Obsolete OrElse nutriment.NutrimentX.Obsolete Is Nothing) Then

                    tableau.AddCell(New PdfPCell(New Phrase(nutriment.NutrimentX.NomTraduction, helvetica)))
                    Dim valeurNutr As PdfPCell
                    ' Values below 1, negatives included, get two decimals and others one, e.g.
                    ' 0.456 gives "0.46" and 12.34 gives "12.3".
                    If nutriment.Valeur < 1 Then
                        valeurNutr = New PdfPCell(New Phrase(Format(nutriment.Valeur, "###0.00"), helvetica))
                    Else
                        valeurNutr = New PdfPCell(New Phrase(Format(nutriment.Valeur, "###0.0"), helvetica))
                    End If
                    valeurNutr.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                    tableau.AddCell(valeurNutr)
                    compteur += 1
                End If
            Next
            '***Ajout des AA comme celui qui a été fait pour le Contrôle Budget/Page 1 vache tarie et préparation poulette et pondeuse***
            If nbEtapeNutriments <> 0 And courbeAcidesAminees = True Then
                Dim nutriment1 As NutrimentCalcul = (From nutr In etapeNumero.Donnees.ListeNutrimentsEtapeEnCours Where nutr.Code_nutriment = 20 Select nutr).SingleOrDefault()
                Dim nutriment2 As NutrimentCalcul = (From nutr In etapeNumero.Donnees.ListeNutrimentsEtapeEnCours Where nutr.Code_nutriment = 21 Select nutr).SingleOrDefault()
                If Not IsNothing(nutriment1) Then
                    tableau.AddCell(New PdfPCell(New Phrase(nutriment1.NutrimentX.NomTraduction, helvetica)))
                    Dim valeurNutr As PdfPCell
                    If nutriment1.Valeur < 1 Then
                        valeurNutr = New PdfPCell(New Phrase(Format(nutriment1.Valeur, "###0.00"), helvetica))
                    Else
                        valeurNutr = New PdfPCell(New Phrase(Format(nutriment1.Valeur, "###0.0"), helvetica))
                    End If
                    valeurNutr.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                    tableau.AddCell(valeurNutr)
                End If

                ' In a three-column table an empty cell completes the row, so later cells do not
                ' shift into the wrong column.
                If nbColonnes = 2 Then tableau.AddCell("")
                If Not IsNothing(nutriment2) Then
                    tableau.AddCell(New PdfPCell(New Phrase(nutriment2.NutrimentX.NomTraduction, helvetica)))
                    Dim valeurNutr As PdfPCell
                    If nutriment2.Valeur < 1 Then
                        valeurNutr = New PdfPCell(New Phrase(Format(nutriment2.Valeur, "###0.00"), helvetica))
                    Else
                        valeurNutr = New PdfPCell(New Phrase(Format(nutriment2.Valeur, "###0.0"), helvetica))
                    End If
                    valeurNutr.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                    tableau.AddCell(valeurNutr)
                End If
                If nbColonnes = 2 Then tableau.AddCell("")
            End If

            ' The price row shows the step's economic cost with two decimals, labelled with the
            ' currency symbol per kg of dry matter.
            If CBool(affichePrix) Then
                tableau.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Prix en ", False, False, "") & SYMBOLE_MONETAIRE & TraitementChaines.Traduire("/kg MS", False, False, ""), helvetica)))

                Dim valeurNutr1 As New PdfPCell(New Phrase(Format(etapeNumero.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques.Cout, "###0.00"), helvetica)) With {.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT}
                tableau.AddCell(valeurNutr1)

                If nbColonnes = 2 Then tableau.AddCell("")
            End If
            ' Rows 0 to -1 means every row. The table is written directly at the absolute
            ' converted position, which is why TotalWidth had to be set when it was created.
            tableau.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos), canvas)


        Catch ex As Exception
            ' The error is only logged and not rethrown, so the caller keeps printing the rest of
            ' the document.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub
#End Region

End Module
