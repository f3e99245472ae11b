' Draws, in a PDF, the selected-ration block for one button: a translated title giving the milk
' production, then a nutrient table written at an absolute position derived from the button. The
' production figure comes from characteristic 12 saved in the database for the button's model and
' page. The table values come from the level matching noPage in the current ration's "P"
' calculation step. Which columns appear depends on whether buttons 1 and 19 exist on the same
' page, on the protein system setting and on the Icownic flag; header and value cells are added
' under the same conditions so they stay aligned. Any exception is logged and ends the printing
' without rethrowing.
Imports LansaTro.GestionDonnees
Imports LansaTro.GestionErreurs
Imports LansaTro.Declarations
Imports LansaTro.TraitementChaines
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports System.Windows.Threading
Imports System.Windows.Documents
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp
Imports System.IO.Packaging
Imports System.Windows
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Markup

Partial Module Impression

#Region "FONCTIONS D'IMPRESSION SPECIFIQUES"

    ''' <summary>Fonction qui imprime la ration sélectionnée (primipares ou multipares) d'un bouton. </summary>
    ''' <param name="myBouton">Le bouton à imprimer </param>
    Private Sub ImprimerRationSelectionne(ByVal myBouton As ModeleBouton, noPage As Integer)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim mes As String

            Dim margSup As Integer = 0
            Dim margGch As Integer = 0

            Dim laPrimipare As DonneesCalcul = Nothing
            Dim ProdPrim As Single

            Dim nbcol As Integer = 13

            Dim stadePhysio As String = "PRIMIPARES"

            ' Button 14 gets the multiparous title; every other button keeps the primiparous one.
            If myBouton.Code_bouton = 14 Then
                nbcol = 11
                stadePhysio = "MULTIPARES"
            End If

            ' SingleOrDefault gives Nothing when no step has moment "P" and throws if several do;
            ' that throw ends up in the Catch below.
            Dim myEtape As EtapeCalcul = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Moment = "P" Select rat).SingleOrDefault

            ' laPrimipare was just set to Nothing, so this production lookup runs on every call,
            ' before the step check below.
            If IsNothing(laPrimipare) Then
                Dim numlact As String
                ' The saved characteristic-12 value for this button, model and page, under the
                ' base technician and region, serves as an element number in the characteristic-12
                ' list, whose label holds the production figure.
                numlact = (From car In db.CaracteristiqueModeleBouton Where car.Code_bouton = myBouton.Code_bouton _
                           And car.Code_modele = myBouton.Code_modele _
                           And car.Code_user = CODE_TECHNICIEN_BASE _
                           And car.Code_region_user = CODE_REGION_BASE _
                           And car.Code_caracteristique = 12 _
                           And car.No_page = noPage Select car.Valeur).SingleOrDefault
                ' CDbl and CSng throw on text that is not numeric, which ends the method through
                ' the Catch.
                ProdPrim = CSng((From car In db.CaracteristiqueListe Where car.Code_caracteristique = 12 _
                                 And car.No_element = CDbl(numlact) Select car.Libelle_element).SingleOrDefault)
            End If

            ' Without a "P" step nothing is drawn, not even the title.
            If IsNothing(myEtape) Then
                Exit Sub
            End If

            ' ProdPrim is a Single, so a production of 0 is what stops printing here.
            If IsNothing(ProdPrim) Or ProdPrim = 0 Then
                Exit Sub
            End If

            ' Two-character values print as they are, others with one decimal: 25 gives "25", 25.5
            ' gives "25.5", 8 gives "8.0", 100 gives "100.0".
            If ProdPrim.ToString.Length = 2 Then
                mes = TraitementChaines.Traduire("RATION SELECTIONNEE " & stadePhysio & " : PRODUCTION") & " " & ProdPrim & " kg " & TraitementChaines.Traduire("DE LAIT") & " "
            Else
                mes = TraitementChaines.Traduire("RATION SELECTIONNEE " & stadePhysio & " : PRODUCTION") & " " & Format(ProdPrim, "0.0") & " kg " & TraitementChaines.Traduire("DE LAIT") & " "
            End If

            ' The title is drawn first, so a later failure leaves the title on the page without
            ' the table.
            ImprimerLogo(myBouton, mes, 10 * myBouton.Ech, True)

            ' define a table and some cell properties
            Dim nbMG As Integer = 9
            ' A button with code 1 on the same model and page removes the nutrient 98 column, so
            ' the column count drops by one.
            Dim myPageMGPro As ModeleBouton = (From md In db.ModeleBouton _
                                            Where md.Code_modele = myBouton.Code_modele And md.Code_user = CODE_TECHNICIEN_BASE _
                                            And md.Code_region_user = CODE_REGION_BASE _
                                            And md.Code_bouton = 1 _
                                            And md.No_page = myBouton.No_page Select md).SingleOrDefault


            If Not IsNothing(myPageMGPro) Then
                nbMG = nbMG - 1
            End If

            ' Same lookup for button 19, whose presence removes the nutrient 12 column outside
            ' Icownic.
            Dim myPage19 As ModeleBouton = (From md In db.ModeleBouton _
                                            Where md.Code_modele = myBouton.Code_modele And md.Code_user = CODE_TECHNICIEN_BASE _
                                            And md.Code_region_user = CODE_REGION_BASE _
                                            And md.Code_bouton = 19 _
                                            And md.No_page = myBouton.No_page Select md).SingleOrDefault

            If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                If Not IsNothing(myPage19) Then
                    nbMG = nbMG - 1
                End If

                ' A non-zero protein system setting removes one more column; each row below must
                ' still add exactly as many cells as the table has columns, since cells fill rows
                ' left to right.
                If RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique <> 0 Then
                    nbMG = nbMG - 1
                End If
            End If

            ' Icownic replaces every decrement with a fixed count.
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                nbMG = 10
            End If

            Dim table As PdfPTable
            ' The steps above leave nbMG between 6 and 10, so every reachable case builds a table.
            ' Each column gets 20 mm, for example 7 columns give 140 mm; TotalWidth must be set
            ' because the table is written at an absolute position with WriteSelectedRows, which
            ' also places it at the button's Xpos plus 18 times Ech and Ypos plus 15 times Ech.
            Select Case nbMG
                Case 6
                    table = New PdfPTable(6)
                    table.TotalWidth = Utilities.MillimetersToPoints(120)
                Case 7
                    table = New PdfPTable(7)
                    table.TotalWidth = Utilities.MillimetersToPoints(140)
                Case 8
                    table = New PdfPTable(8)
                    table.TotalWidth = Utilities.MillimetersToPoints(160)
                Case 9
                    table = New PdfPTable(9)
                    table.TotalWidth = Utilities.MillimetersToPoints(180)
                Case 10
                    ' A count of 10 still builds a 9-column, 180 mm table.
                    table = New PdfPTable(9)
                    table.TotalWidth = Utilities.MillimetersToPoints(180)
                Case Else
                    table = Nothing
            End Select

            ' The size is set on helveticaBold itself, which is declared outside this method, so
            ' it stays 8 after the call.
            helveticaBold.Size = 8
            table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(10), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("/KG MS"), helveticaBold)))

            ' One header per code returned by RenvoieCodeMAT, matched in the data row by the
            ' protein system values or one blank each.
            For Each nut As CodesNutriments In RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT
                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(nut), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
            Next

            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(73), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(81), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(148), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(130), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(5), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
            Else
                ' Outside Icownic the 98 and 12 headers follow the same button conditions that
                ' lowered nbMG, and the data row repeats them.
                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(70), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))

                If IsNothing(myPageMGPro) Then
                    table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(98), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
                End If

                If IsNothing(myPage19) Then
                    table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(12), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("/KG MS"), helveticaBold)))
                End If

                table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(5), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))

            End If

            ' These last two headers sit over the P and Ca ratios written at the end of the data
            ' row.
            table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(31), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))
            table.AddCell(New PdfPCell(New Phrase(RenvoieNom(CStr(33), "NUTRIMENT") & vbCrLf & TraitementChaines.Traduire("g/KG MS"), helveticaBold)))


            ' The level whose Noniveau equals noPage supplies the data row; more than one match
            ' throws.
            laPrimipare = (From rat As NiveauCI In myEtape.ListeNiveauCI Where rat.Noniveau = noPage Select rat.Donnees).SingleOrDefault

            helvetica.Size = 8
            ' Without data for this level only the header row is printed. The first value is UFL
            ' per kg of dry matter: UFL 20.4 with MSTI 20 prints "1.02".
            If Not IsNothing(laPrimipare) Then
                ' write the rows

                table.AddCell(New PdfPCell(New Phrase(Format(laPrimipare.Apports.UFL / laPrimipare.Apports.MSTI, "###0.##"), helvetica)))
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    ' Icownic writes a single protein cell, MAEff divided by MSTI.
                    table.AddCell(New PdfPCell(New Phrase(Format(laPrimipare.Apports.SystemeProteique.MAEff / laPrimipare.Apports.MSTI, "###0.##"), helvetica)))
                Else
                    If Not IsNothing(laPrimipare.Apports.SystemeProteique) Then
                        ' Each protein system value is divided by MSTI, for example 3200 over 20
                        ' prints "160".
                        For Each xx As Single In laPrimipare.Apports.SystemeProteique.GetSystemeProteiqueCalcul
                            table.AddCell(New PdfPCell(New Phrase(Format(xx / laPrimipare.Apports.MSTI, "###0.##"), helvetica)))
                        Next
                    Else
                        ' One blank cell per RenvoieCodeMAT header is added when no protein system is set.
                        For Each codeMat As CodesNutriments In RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT
                            table.AddCell("")
                        Next
                    End If

                End If
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    ' The five codes are read in the order of the five Icownic headers above;
                    ' these values are printed as stored, not divided by MSTI like the Apports
                    ' figures.
                    Dim codesUFL_ICOWNIC() As CodesNutriments = {CodesNutriments.MAT, CodesNutriments.MPRc, CodesNutriments.GLRum, CodesNutriments.Amidon, CodesNutriments.CB}
                    Dim nut As NutrimentCalcul
                    For Each cod In codesUFL_ICOWNIC
                        ' SingleOrDefault throws if a code appears twice in the list, ending the
                        ' method through the Catch.
                        nut = (From nutt In laPrimipare.ListeNutrimentsEtapeEnCours Where nutt.Code_nutriment = cod Select nutt).SingleOrDefault
                        If Not IsNothing(nut) Then
                            table.AddCell(New PdfPCell(New Phrase(Format(nut.Valeur, "###0.##"), helvetica)))
                        Else
                            ' A blank cell keeps the following values under their own headers.
                            table.AddCell("")
                        End If
                    Next
                Else
                    Dim nut As NutrimentCalcul
                    ' Nutrient 70 is always present as a column outside Icownic, so it always gets
                    ' a value or a blank.
                    nut = (From nutt In laPrimipare.ListeNutrimentsEtapeEnCours Where nutt.Code_nutriment = 70 Select nutt).SingleOrDefault
                    If Not IsNothing(nut) Then
                        table.AddCell(New PdfPCell(New Phrase(Format(nut.Valeur, "###0.##"), helvetica)))
                    Else
                        table.AddCell("")
                    End If
                    ' Same condition as the header, so the 98 cell appears only when its column
                    ' exists.
                    If IsNothing(myPageMGPro) Then
                        nut = (From nutt In laPrimipare.ListeNutrimentsEtapeEnCours Where nutt.Code_nutriment = 98 Select nutt).SingleOrDefault
                        If Not IsNothing(nut) Then
                            table.AddCell(New PdfPCell(New Phrase(Format(nut.Valeur, "###0.##"), helvetica)))
                        Else
                            table.AddCell("")
                        End If
                    End If

                    ' Same condition as the nutrient 12 header.
                    If IsNothing(myPage19) Then
                        nut = (From nutt In laPrimipare.ListeNutrimentsEtapeEnCours Where nutt.Code_nutriment = 12 Select nutt).SingleOrDefault
                        If Not IsNothing(nut) Then
                            table.AddCell(New PdfPCell(New Phrase(Format(nut.Valeur, "###0.##"), helvetica)))
                        Else
                            table.AddCell("")
                        End If
                    End If

                    ' Nutrient 5 closes the variable block, matching the header written just
                    ' before 31 and 33.
                    nut = (From nutt In laPrimipare.ListeNutrimentsEtapeEnCours Where nutt.Code_nutriment = 5 Select nutt).SingleOrDefault
                    If Not IsNothing(nut) Then
                        table.AddCell(New PdfPCell(New Phrase(Format(nut.Valeur, "###0.##"), helvetica)))
                    Else
                        table.AddCell("")
                    End If
                End If

                ' Phosphorus and calcium are given per kg of dry matter: P 80 with MSTI 20 prints
                ' "4".
                table.AddCell(New PdfPCell(New Phrase(Format(laPrimipare.Apports.P / laPrimipare.Apports.MSTI, "###0.##"), helvetica)))
                table.AddCell(New PdfPCell(New Phrase(Format(laPrimipare.Apports.Ca / laPrimipare.Apports.MSTI, "###0.##"), helvetica)))

            End If

            ' write the table to an absolute position
            table.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 18 * myBouton.Ech), ConvertY(myBouton.Ypos + 15 * myBouton.Ech), canvas)


        Catch ex As Exception
            ' The error is only logged; the caller gets no signal that the table was not printed.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region

End Module
