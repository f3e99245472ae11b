' Draws the Opti'pHibre indicator block and its comment onto the shared PDF canvas and document of
' the Impression module. The chart routine reads the production bounds for both axes and takes the
' current values from the calculation data. It stops without drawing if either value is zero or
' above its bound; otherwise it lays out the axis labels, arrows, the background picture and a
' cross marking the point. The comment routine word-wraps the ration's free text under a logo
' heading. A helper fills and strokes a rounded rectangle, then restores black colours.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO.File
Imports System.Reflection
Imports System.Windows.Media

Partial Module Impression

    ''' <summary>
    ''' Coordinates are in millimetres relative to the button and go through ConvertX/ConvertY. When
    ''' no step is given, the data for page noPage come from RenvoieDonneesModele.
    ''' </summary>
    Private Sub ImprimerOptipHibre(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim hauteurTexte As Single
        Dim rectangle As iTextSharp.text.Rectangle
        Dim posX, posY, largeurTexte, hauteurImage, largeurImage As Single
        Dim donnees As DonneesCalcul
        If IsNothing(etape) Then
            donnees = RenvoieDonneesModele(noPage, True)
        Else
            donnees = etape.Donnees
        End If
        Dim minX, maxX, minY, maxY, valeurX, valeurY As Single
        Dim texteDigestibilite, texteSecurite, cheminImage As String
        Dim uriImage As Uri
        Dim image As iTextSharp.text.Image
        Dim echelleX, echelleY As Single
        Dim listeCodes As Declarations.CodesIndicateurs()
        Try
            ' -1 marks a bound that was not found. Since any positive value exceeds -1, a missing
            ' bound makes the checks below exit.
            minX = -1
            maxX = -1
            minY = -1
            maxY = -1
            listeCodes = {Declarations.CodesIndicateurs.OptipHibreX, Declarations.CodesIndicateurs.OptipHibreY}
            Dim indicateur As IndicateurCalcul
            Dim indicateurProduction As IndicateurProduction
            For Each code As Declarations.CodesIndicateurs In listeCodes
                ' Each indicator code is looked up once in the current ration's list. If it is
                ' absent, that axis keeps its -1 bounds and no value is read on that pass.
                indicateur = (From liste In RationEnCours.IndicateurViewModel.ListeIndicateur Where liste.Code_indicateur = code Select liste).SingleOrDefault
                If Not IsNothing(indicateur) Then
                    indicateurProduction = IndicateurProductionRepository.GetElement(RationEnCours.Code_production.Value, RationEnCours.Code_race.Value, code, 0, -1)
                    If Not IsNothing(indicateurProduction) Then
                        If code = Declarations.CodesIndicateurs.OptipHibreX Then
                            minX = CSng(indicateurProduction.Min)
                            maxX = CSng(indicateurProduction.Max)
                        Else
                            minY = CSng(indicateurProduction.Min)
                            maxY = CSng(indicateurProduction.Max)
                        End If
                    End If
                    ' Both values are reread on each pass of the loop, whichever code is being
                    ' handled. Y is the nutrient with code 132.
                    valeurX = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.OptipHibre
                    valeurY = (From nutr In donnees.ListeNutrimentsEtapeEnCours Where nutr.Code_nutriment = 132 Select nutr.Valeur).SingleOrDefault
                End If
            Next
            ' Example: with maxX = 100, valeurX = 120 prints nothing, and valeurX = 0 also prints
            ' nothing.
            If valeurX = 0 Or valeurX > maxX Then Exit Sub
            If valeurY = 0 Or valeurY > maxY Then Exit Sub

            posX = myBouton.Xpos + Utilities.PointsToMillimeters(15)
            posY = myBouton.Ypos

            texteDigestibilite = TraitementChaines.Traduire("Digestibilité", False, False, "")
            canvas.SetFontAndSize(bf_helv, 12)
            hauteurTexte = Utilities.PointsToMillimeters(12)
            largeurTexte = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteDigestibilite, True))
            AddTextAligned(0, texteDigestibilite, ConvertX(posX), ConvertY(posY + hauteurTexte), 0)

            texteSecurite = TraitementChaines.Traduire("Securité", False, False, "")
            canvas.SetFontAndSize(bf_helv, 12)
            hauteurTexte = Utilities.PointsToMillimeters(12)
            largeurTexte = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteSecurite, True))
            ' "Securité" is right-aligned on the far corner of the box. The box size is the
            ' button's percentage of the page size, converted to millimetres and scaled by Ech.
            AddTextAligned(0, texteSecurite, ConvertX(posX + Utilities.PointsToMillimeters(doc.PageSize.Width * myBouton.BoutonX.Largeur_pc / 100) * myBouton.Ech - largeurTexte), ConvertY(posY + Utilities.PointsToMillimeters(doc.PageSize.Height * myBouton.BoutonX.Hauteur_pc / 100) * myBouton.Ech + hauteurTexte), 0)

            ' A small chevron at the start of the axes, with its apex at (posX + 3, posY + 10)
            ' times Ech, the corner where the rectangle below starts.
            canvas.MoveTo(ConvertX(posX), ConvertY(posY + 15 * myBouton.Ech))
            canvas.LineTo(ConvertX(posX + 3 * myBouton.Ech), ConvertY(posY + 10 * myBouton.Ech))
            canvas.LineTo(ConvertX(posX + 6 * myBouton.Ech), ConvertY(posY + 15 * myBouton.Ech))
            canvas.Stroke()

            ' A matching chevron at the opposite corner, with its apex at the box's full width and
            ' 5 Ech short of its full height.
            canvas.MoveTo(ConvertX(posX + Utilities.PointsToMillimeters(doc.PageSize.Width * myBouton.BoutonX.Largeur_pc / 100) * myBouton.Ech - 5 * myBouton.Ech), ConvertY(posY + Utilities.PointsToMillimeters(doc.PageSize.Height * myBouton.BoutonX.Hauteur_pc / 100) * myBouton.Ech - 8 * myBouton.Ech))
            canvas.LineTo(ConvertX(posX + Utilities.PointsToMillimeters(doc.PageSize.Width * myBouton.BoutonX.Largeur_pc / 100) * myBouton.Ech), ConvertY(posY + Utilities.PointsToMillimeters(doc.PageSize.Height * myBouton.BoutonX.Hauteur_pc / 100) * myBouton.Ech - 5 * myBouton.Ech))
            canvas.LineTo(ConvertX(posX + Utilities.PointsToMillimeters(doc.PageSize.Width * myBouton.BoutonX.Largeur_pc / 100) * myBouton.Ech - 5 * myBouton.Ech), ConvertY(posY + Utilities.PointsToMillimeters(doc.PageSize.Height * myBouton.BoutonX.Hauteur_pc / 100) * myBouton.Ech - 2 * myBouton.Ech))
            canvas.Stroke()

            ' Only the top and left borders are drawn, so the rectangle shows as a pair of axes
            ' meeting at the first chevron's apex.
            rectangle = New iTextSharp.text.Rectangle(ConvertX(posX + 3 * myBouton.Ech), ConvertY(posY + 10 * myBouton.Ech), ConvertX(posX + Utilities.PointsToMillimeters(doc.PageSize.Width * myBouton.BoutonX.Largeur_pc / 100) * myBouton.Ech), ConvertY(posY + Utilities.PointsToMillimeters(doc.PageSize.Height * myBouton.BoutonX.Hauteur_pc / 100) * myBouton.Ech - 5 * myBouton.Ech)) With {.Border = iTextSharp.text.Rectangle.TOP_BORDER Or iTextSharp.text.Rectangle.LEFT_BORDER, .BorderWidth = Utilities.MillimetersToPoints(0.3)}
            doc.Add(rectangle)

            cheminImage = Declarations.REP_APPLI & "/Images/Indicateurs/Fond_optiphibre_generique.png"
            uriImage = New Uri(cheminImage, UriKind.Absolute)
            image = iTextSharp.text.Image.GetInstance(uriImage)
            ' The picture is scaled to the box size minus fixed margins. SetAbsolutePosition takes
            ' the lower-left corner, which is why the scaled height is added when positioning it.
            image.ScaleAbsolute(doc.PageSize.Width * myBouton.BoutonX.Largeur_pc / 100 * myBouton.Ech - ConvertX(8 * myBouton.Ech), doc.PageSize.Height * myBouton.BoutonX.Hauteur_pc / 100 * myBouton.Ech - ConvertX(20 * myBouton.Ech))
            image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 13 * myBouton.Ech), ConvertY(myBouton.Ypos + Utilities.PointsToMillimeters(image.ScaledHeight) + 10 * myBouton.Ech))
            doc.Add(image)

            hauteurImage = Utilities.PointsToMillimeters(image.ScaledHeight)
            largeurImage = Utilities.PointsToMillimeters(image.ScaledWidth)
            ' These are data units per millimetre of picture. With maxX = 100 and a 50 mm wide
            ' picture, echelleX = 2, so valeurX = 40 lands 20 mm from the picture's left edge.
            echelleX = maxX / largeurImage
            echelleY = maxY / hauteurImage

            canvas.SetRGBColorFill(0, 0, 0)
            ' Two 3 Ech diagonals cross at the point, with offsets of 13 Ech and 10 Ech matching
            ' those used to place the picture. valeurY / echelleY is subtracted from the picture
            ' height, so 0 falls at posY + hauteurImage + 10 Ech and maxY at posY + 10 Ech.
            canvas.MoveTo(ConvertX(myBouton.Xpos + valeurX / echelleX - 1.5 * myBouton.Ech + 13 * myBouton.Ech), ConvertY(posY + hauteurImage - valeurY / echelleY - 1.5 * myBouton.Ech + 10 * myBouton.Ech))
            canvas.LineTo(ConvertX(myBouton.Xpos + valeurX / echelleX + 1.5 * myBouton.Ech + 13 * myBouton.Ech), ConvertY(posY + hauteurImage - valeurY / echelleY + 1.5 * myBouton.Ech + 10 * myBouton.Ech))
            canvas.MoveTo(ConvertX(myBouton.Xpos + valeurX / echelleX + 1.5 * myBouton.Ech + 13 * myBouton.Ech), ConvertY(posY + hauteurImage - valeurY / echelleY - 1.5 * myBouton.Ech + 10 * myBouton.Ech))
            canvas.LineTo(ConvertX(myBouton.Xpos + valeurX / echelleX - 1.5 * myBouton.Ech + 13 * myBouton.Ech), ConvertY(posY + hauteurImage - valeurY / echelleY + 1.5 * myBouton.Ech + 10 * myBouton.Ech))
            canvas.Stroke()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Lines are wrapped at about 50 characters and spaced 3 Ech apart. The first line sits 13.33
    ''' Ech plus one font height below the button's Ypos.
    ''' </summary>
    Private Sub ImprimerCommentaireOptipHibre(myBouton As ModeleBouton)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim commentaire As String = RationEnCours.Commentaire_optiphibre
            ImprimerLogo(myBouton, TraitementChaines.Traduire("Commentaire Opti'pHibre", False, False, ""), 0, False)
            canvas.SetFontAndSize(bf_helv, 7 * myBouton.Ech)
            Dim hauteurPolice As Single = Utilities.PointsToMillimeters(7 * myBouton.Ech)
            Dim noParagraphe As Integer = 0
            Dim position As Integer
            Dim mot, ligne As String
            Dim noLigne As Integer = 0
            ' The array has one element, so the whole comment is handled as a single paragraph. A
            ' Nothing comment has Len 0 and prints only an empty line.
            For Each paragraphe As String In {commentaire}
                ligne = ""
                position = 1
                Do Until position > Len(paragraphe)
                    mot = ""
                    ' Collects characters up to the next space, carriage return or end of text.
                    Do While position <= Len(paragraphe) And Mid(paragraphe, position, 1) <> " " And Mid(paragraphe, position, 1) <> vbCr
                        mot &= Mid(paragraphe, position, 1)
                        position += 1
                    Loop
                    ' Past the end of the text, Mid returns an empty string, so the last word also
                    ' takes this branch.
                    If Mid(paragraphe, position, 1) <> vbCr Then
                        position += 1
                        ' The trailing space counts toward the limit. A 46-character line plus a
                        ' 5-character word gives 51, so the line is printed and the word starts
                        ' the next one.
                        If Not Len(ligne & mot) > 50 Then
                            ligne = ligne & mot & " "
                        Else
                            AddTextAligned(0, ligne, ConvertX(myBouton.Xpos + 4 * myBouton.Ech), ConvertY(myBouton.Ypos + 13.33 * myBouton.Ech + hauteurPolice + noLigne * 3 * myBouton.Ech), 0)
                            ligne = mot & " "
                            noLigne += 1
                        End If
                    Else
                        ' Skips two characters, treating the return as CR followed by LF, then
                        ' prints the line built so far.
                        position += 2
                        AddTextAligned(0, ligne, ConvertX(myBouton.Xpos + 4 * myBouton.Ech), ConvertY(myBouton.Ypos + 13.33 * myBouton.Ech + hauteurPolice + noLigne * 3 * myBouton.Ech), 0)
                        ligne = ""
                        noLigne += 1
                    End If
                Loop
                ' Prints whatever remains after the last word.
                AddTextAligned(0, ligne, ConvertX(myBouton.Xpos + 4 * myBouton.Ech), ConvertY(myBouton.Ypos + 13.33 * myBouton.Ech + hauteurPolice + noLigne * 3 * myBouton.Ech), 0)
                noParagraphe += 1
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

#Region "DRAWROUNDRECTANGLE"
    ''' <summary>
    ''' y1 is the upper edge in PDF units, since the rectangle is built from (x1, y2) with height y1
    ''' - y2. Colour channels are passed as 0 to 255 values.
    ''' </summary>
    Private Sub DrawRoundRectangle(x1 As Single, y1 As Single, x2 As Single, y2 As Single, ech As Single, fill As System.Windows.Media.Color, stroke As System.Windows.Media.Color)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            canvas.SetRGBColorFill(fill.R, fill.G, fill.B)
            canvas.SetRGBColorStroke(stroke.R, stroke.G, stroke.B)
            canvas.SetLineWidth(0.5 * ech)
            ' The corner radius is a quarter of the height, capped at 3 ech. With ech 1, a height
            ' of 8 gives 2 and a height of 20 gives 3.
            canvas.RoundRectangle(x1, y2, x2 - x1, y1 - y2, Math.Min((y1 - y2) / 4, 3 * ech))
            canvas.FillStroke()
            ' Fill and stroke are reset to black so later text and lines on the shared canvas are
            ' not tinted.
            canvas.SetRGBColorFill(0, 0, 0)
            canvas.SetRGBColorStroke(0, 0, 0)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region

End Module
