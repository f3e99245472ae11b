' Draws parts of a ration printout into a PDF with iTextSharp: a bottom banner image, an optional
' background picture with a dated footer, a boxed header with the EleveurX details, and a
' word-wrapped comment box. Each routine writes through the module-level doc and canvas and reads
' RationEnCours, so all three must be set before any drawing call. Positions come from a
' ModeleBouton's Xpos, Ypos and scale Ech, passed through ConvertX and ConvertY. Errors are caught
' and logged inside each routine, so a failure stops only that element.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports iTextSharp.text.Utilities
Imports System.IO
Imports LansaTro.GestionApplication
Imports System.Reflection
Imports System.Windows.media
Imports System.Linq

Partial Module Impression

	''' <summary>
	''' Images and rectangles go to doc, while text goes to canvas, so both must target the document
	''' currently being built.
	''' </summary>
	Dim doc As Document
	Dim canvas As PdfContentByte
    Dim RationEnCours As Ration

	Private Sub ImprimerBandeauBas(myBouton As ModeleBouton, noPage As Integer)
		Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
		Try
			Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
			' With no illustration code there is nothing to draw; otherwise the illustration
			' record is looked up once and cached on the button, and SingleOrDefault throws if
			' several records match.
			If IsNothing(myBouton.Code_illustration) Then Return
			If IsNothing(myBouton.IllustrationX) Then
                myBouton.IllustrationX = db.Illustration.Where(Function(c) c.Code_illustration = myBouton.Code_illustration).SingleOrDefault
			End If
			Dim uri As System.Uri
			' Without a file name the path from GetURL is used, and when that path is missing too,
			' nothing is drawn.
			If IsNothing(myBouton.IllustrationX.Fichier_illustration) Then
				uri = GetURL()
			Else
                uri = New System.Uri(REP_APPLI & "/Images/Logos/" & myBouton.IllustrationX.Fichier_illustration, UriKind.Absolute)
			End If
			If IsNothing(uri) Then Return
			Dim logo As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uri)
			' Fits the image to the full page width and keeps its aspect ratio, e.g. a 1000x200
			' image on a 595-point page becomes 595x119.
			logo.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * logo.Height / logo.Width)
			' iTextSharp places an image by its lower-left corner, so the scaled height, converted
			' to the units of Ypos, is added to Ypos.
			logo.SetAbsolutePosition(0, ConvertY(myBouton.Ypos + PointsToMillimeters(logo.ScaledHeight)))
			doc.Add(logo)
		Catch ex As Exception
			EcritLog(ex.Message)
			EnvoieLog()
		End Try
	End Sub

	Private Sub ImprimerPage(imageFond As Boolean)
		Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
		Try
			' For any workshop code outside 1 to 7, nomImage keeps whatever value it held before.
			If RationEnCours.ModeleX.Image_fond Then
                    Select Case RationEnCours.ProductionX.Code_atelier
                        Case 1
                            nomImage = "VacheLaitiere"
                        Case 2
                            nomImage = "GenisseLaitiere"
                        Case 3
                            nomImage = "BovinViande"
                        Case 4
                            nomImage = "BrebisLaitiere"
                        Case 5
                            nomImage = "ChevreLaitiere"
                        Case 6
                            nomImage = "VacheAllaitante"
                        Case 7
                            nomImage = "BrebisViande"
                    End Select
                If IO.File.Exists(REP_APPLI & "/Images/Picto/" & nomImage & "60.jpg") Then
                    Dim uri As New System.Uri(REP_APPLI & "/Images/Picto/" & nomImage & "60.jpg", UriKind.Absolute)
                    Dim fond As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uri)
                    ' Fits the picture to the page width less 50 points, then centres it and lifts
                    ' it 25 points; e.g. a 600x400 image on 595x842 becomes 545x363.3 and sits at
                    ' (25, 264.3).
                    fond.ScaleToFit(doc.PageSize.Width - 50, (doc.PageSize.Width - 50) * fond.Height / fond.Width)
                    fond.SetAbsolutePosition((doc.PageSize.Width - fond.ScaledWidth) / 2, (doc.PageSize.Height - fond.ScaledHeight) / 2 + 25)
                    doc.Add(fond)
                End If
			End If
			canvas.SetFontAndSize(BaseFont.CreateFont(), 7.5F)
			If LANGUE_ABBR = "FR" Then
				' The French footer reads "le dd/MM/yyyy à HH:mm"; other languages show only the
				' date and time separated by spaces.
				AddTextAligned(PdfContentByte.ALIGN_LEFT, "le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm"), ConvertX(5), ConvertX(6.7), 0)
			Else
				AddTextAligned(PdfContentByte.ALIGN_LEFT, Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm"), ConvertX(5), ConvertX(6.7), 0)
			End If
			If LOGO_SOCIETE = "CYNOBEX" Then
				AddTextAligned(PdfContentByte.ALIGN_LEFT, NOM_APPLI & " : " & Traduire("Prédiction de production indicative - Document non contractuel"), ConvertX(40), ConvertX(6.7), 0)
			Else
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, "Icownic by CybeRia : " & Traduire("Prédiction de production indicative - Document non contractuel"), ConvertX(40), ConvertX(6.7), 0)
                Else
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Traduire("Prédiction de production indicative - Document non contractuel"), ConvertX(40), ConvertX(6.7), 0)
                End If
			End If
		Catch ex As Exception
			Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
		End Try
	End Sub

	Public Sub AddTextAligned(alignment As Integer, text As String, x As Single, y As Single, rotation As Single)
		' In Visual Basic a Nothing string compares equal to "", so null text is skipped as well
		' as empty text.
		If text = "" Then Return
		' The Save/Restore pair keeps any state changed by this text block from leaking into later
		' drawing.
		canvas.SaveState()
		canvas.BeginText()
		canvas.ShowTextAligned(alignment, text, x, y, rotation)
		canvas.EndText()
		canvas.RestoreState()
	End Sub

	Private Function GetURL() As System.Uri
		Dim url As System.Uri
		Dim chemin As String = GestionInterfaces.ApplicationJalveLio.GetBandeauBasPas
		' Comparing Nothing with "" is False here, so a missing path or a file that does not exist
		' both give Nothing.
		If chemin <> "" AndAlso IO.File.Exists(chemin) Then
			url = New System.Uri(chemin, UriKind.Absolute)
		Else
			url = Nothing
		End If
		Return url
	End Function

	Private Sub ImprimerEntete(myBouton As ModeleBouton, noPage As Integer)

		Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
		Try
			' Draws the 90 by 24 frame, scaled by Ech, in light grey and black.
			DrawRoundRectangle(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos), ConvertX(myBouton.Xpos + 90 * myBouton.Ech), ConvertY(myBouton.Ypos + 24 * myBouton.Ech), myBouton.Ech, System.Windows.media.Color.FromRgb(230, 230, 230), System.Windows.media.Color.FromRgb(0, 0, 0))
			' Characteristic 2 of this button, page and base user overrides the company name on
			' the first row; a null or empty value falls back to LOGO_SOCIETE.
			Dim logo As String = db.CaracteristiqueModeleBouton.Where(Function(car) car.Code_bouton = myBouton.Code_bouton And car.Code_modele = myBouton.Code_modele And car.Code_user = Declarations.CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 2 And car.No_page = noPage).Select(Function(car) car.Valeur).SingleOrDefault
			If IsNothing(logo) OrElse logo = "" Then
				logo = LOGO_SOCIETE
			End If
			canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
			' The font size, converted into the units of Ypos, is added to each row offset so that
			' the baseline sits one font height below the row's top; with Ech = 1 the rows start
			' at 2.5, 7.5, 12.5 and 17.5.
			Dim sizePts As Single = PointsToMillimeters(10 * myBouton.Ech)
			AddTextAligned(PdfContentByte.ALIGN_LEFT, logo, ConvertX(myBouton.Xpos + 3 * myBouton.Ech), ConvertY(myBouton.Ypos + 2.5 * myBouton.Ech + sizePts), 0)
			' Characteristic 1 gives the second row, falling back to the base technician name.
			logo = db.CaracteristiqueModeleBouton.Where(Function(car) car.Code_bouton = myBouton.Code_bouton And car.Code_modele = myBouton.Code_modele And car.Code_user = Declarations.CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 1 And car.No_page = noPage).Select(Function(car) car.Valeur).SingleOrDefault
			If IsNothing(logo) OrElse logo = "" Then
				logo = Declarations.NOM_TECHNICIEN_BASE
			End If
			AddTextAligned(PdfContentByte.ALIGN_LEFT, logo, ConvertX(myBouton.Xpos + 3 * myBouton.Ech), ConvertY(myBouton.Ypos + 7.5 * myBouton.Ech + sizePts), 0)
			AddTextAligned(PdfContentByte.ALIGN_LEFT, RationEnCours.EleveurX.Nom_exploitation, ConvertX(myBouton.Xpos + 3 * myBouton.Ech), ConvertY(myBouton.Ypos + 12.5 * myBouton.Ech + sizePts), 0)
            Dim lib_ville As String = Traduire("à")
			lib_ville &= " "
            AddTextAligned(PdfContentByte.ALIGN_LEFT, lib_ville, ConvertX(myBouton.Xpos + 3 * myBouton.Ech), ConvertY(myBouton.Ypos + 17.5 * myBouton.Ech + sizePts), 0)
            ' The width is measured while the bold font is still active, because "à " was drawn in
            ' bold.
            Dim largeur As Single = canvas.GetEffectiveStringWidth(lib_ville, True)
            canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
			logo = RationEnCours.EleveurX.Code_postal & " " & RationEnCours.EleveurX.Ville & " "
			' lib_ville holds everything already drawn on this row. Each next piece starts after
			' the summed width of the earlier pieces, each measured in its own font.
			AddTextAligned(PdfContentByte.ALIGN_LEFT, logo, ConvertX(myBouton.Xpos + 3 * myBouton.Ech + PointsToMillimeters(largeur)), ConvertY(myBouton.Ypos + 17.5 * myBouton.Ech + sizePts), 0)
			lib_ville += logo
			largeur += canvas.GetEffectiveStringWidth(logo, True)
			' The symbol is drawn only when this font file exists; otherwise the phone number
			' directly follows the city.
			If IO.File.Exists("c:/windows/fonts/wingding_0.ttf") Then
				Dim bf_wingding As BaseFont = BaseFont.CreateFont("c:/windows/fonts/wingding_0.ttf", "Cp1252", BaseFont.EMBEDDED)
				canvas.SetFontAndSize(bf_wingding, 12 * myBouton.Ech)
				AddTextAligned(PdfContentByte.ALIGN_LEFT, "(", ConvertX(myBouton.Xpos + 3 * myBouton.Ech + PointsToMillimeters(largeur)), ConvertY(myBouton.Ypos + 17.5 * myBouton.Ech + sizePts), 0)
				largeur += canvas.GetEffectiveStringWidth("(", True)
				lib_ville &= "("
			End If
			canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
			If Not IsNothing(RationEnCours.EleveurX.No_telephone) Then AddTextAligned(PdfContentByte.ALIGN_LEFT, RationEnCours.EleveurX.No_telephone, ConvertX(myBouton.Xpos + 3 * myBouton.Ech + PointsToMillimeters(largeur)), ConvertY(myBouton.Ypos + 17.5 * myBouton.Ech + sizePts), 0)
		Catch ex As Exception
			Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
		End Try
	End Sub

	Private Sub ImprimerCommentaire(myBouton As ModeleBouton, noPage As Integer)
		Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
		Dim commentaire As String = ""
		Try
			If Not IsNothing(RationEnCours.ListeCommentaires) Then
				' ListeCommentaires is indexed by noPage from zero, so a page with no matching
				' entry prints nothing.
				If RationEnCours.ListeCommentaires.Count > noPage Then
                    commentaire = RationEnCours.ListeCommentaires(noPage).Texte_commentaire
				End If
			End If
			If commentaire = "" Then Return
			imprimerLogo(myBouton,Traduire("COMMENTAIRE"),0,True)
			Dim x As Single = myBouton.Xpos + 22 * myBouton.Ech
			Dim y As Single = myBouton.Ypos + 11 * myBouton.Ech
			' Grey box from (4, 4) to (61, 43) times Ech relative to x, y; text wraps at 54*Ech
			' and stops at its bottom edge.
			Dim myCarre As New Rectangle(ConvertX(x + 4 * myBouton.Ech), ConvertY(y + 4 * myBouton.Ech), ConvertX(x + 61 * myBouton.Ech), ConvertY(y + 43 * myBouton.Ech))
			myCarre.BackgroundColor = New BaseColor(230, 230, 230)
			doc.Add(myCarre)
            canvas.SetFontAndSize(bf_helv, 11 * myBouton.Ech)

            Dim sizePts As Single = PointsToMillimeters(11 * myBouton.Ech)
			Dim i As Integer = 1
			Dim ligneCourante As String = ""
            Dim MotCourant As String = ""
            Dim myC As String = commentaire
			Dim lineSpacing As Single = y + 3.2 * myBouton.Ech
			' Stops once the text is used up or the next line would start below the box.
			While i <= Len(myC) And lineSpacing <= y + 43 * myBouton.Ech
                ' Collects one word up to a space, CR or LF, or until its width reaches 52*Ech, so
                ' an overlong word is cut into pieces handled as separate words. Past the end, Mid
                ' returns "" and InStr of "" returns 1, which also ends the word.
                While (myC <> "") And (InStr(vbCrLf & " ", Mid(myC, i, 1)) = 0) And ((PointsToMillimeters(canvas.GetEffectiveStringWidth(MotCourant, True))) < (52 * myBouton.Ech))
                    MotCourant &= Mid(myC, i, 1)
                    i += 1
                End While

                If ligneCourante = "" Then
                    ligneCourante = MotCourant
                Else
                    ' The width test leaves out the joining space; when the word does not fit, the
                    ' current line is drawn and the word starts the next one.
                    If PointsToMillimeters(canvas.GetEffectiveStringWidth(ligneCourante & MotCourant, True)) > 54 * myBouton.Ech Then
						Dim xMot As Single = x + 6 * myBouton.Ech
						' Each drawn line moves down 1*Ech before and 4*Ech after drawing, 5*Ech
						' per line.
						lineSpacing += 1 * myBouton.Ech
                        AddTextAligned(PdfContentByte.ALIGN_LEFT, ligneCourante, ConvertX(xMot), ConvertY(lineSpacing + sizePts), 0)
						lineSpacing += 4 * myBouton.Ech
                        ligneCourante = MotCourant
                    Else
                        ligneCourante &= " " & MotCourant
                    End If
                End If

                ' Only a CR LF pair forces a line break; a lone CR or LF just separates words like
                ' a space.
                If vbCrLf = Mid(myC, i, 2) Then
					Dim xMot As Single = x + 6 * myBouton.Ech
					lineSpacing += 1 * myBouton.Ech
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, ligneCourante, ConvertX(xMot), ConvertY(lineSpacing + sizePts), 0)
					lineSpacing += 4 * myBouton.Ech
                   ligneCourante = ""
                End If

                MotCourant = ""
                ' Skips one separator; for CR LF the LF is left for the next pass, which reads an
                ' empty word and skips it.
                If InStr(vbCrLf & " ", Mid(myC, i, 1)) > 0 Then i += 1
			End While
            Dim mot As String = ligneCourante
			Dim xMot1 As Single = x + 6 * myBouton.Ech
			lineSpacing += 1 * myBouton.Ech
			' Draws the last pending line only if it still falls inside the box.
			If lineSpacing <= y + 43 * myBouton.Ech Then AddTextAligned(PdfContentByte.ALIGN_LEFT, mot, ConvertX(xMot1), ConvertY(lineSpacing + sizePts), 0)

		Catch ex As Exception
			Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
		End Try
	End Sub

End Module
