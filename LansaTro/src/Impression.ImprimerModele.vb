' Builds a PDF report of the current ration from a saved page layout and opens it. ImprimerModele
' picks a writable temp file, then sets the module-wide doc, pdfWriter, canvas and RationEnCours
' that every drawing routine here reads. It then walks up to three layout pages, fetches the
' blocks placed on each, and sends each block by its Code_bouton to a drawing routine. Positions
' are layout values passed to ConvertX/ConvertY, and offsets and font heights in millimetres are
' added to them, all multiplied by the block's Ech factor. ImprimerBalance and ImprimerNDF are two
' of these routines, and ImprimerBalance also calls ImprimerCamembert with a half-scale copy of
' its own block.
Imports System.Reflection
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Windows.Input

Partial Module Impression

    Private stamper As PdfStamper
    Private nomImage As String = ""

    Private TableHeight As Single

    ''' <summary>
    ''' Helvetica fonts at 10 pt. They exist to supply the BaseFont fields below, because
    ''' canvas.SetFontAndSize takes a BaseFont and not a Font.
    ''' </summary>
    Private helveticaBold As New Font(Font.HELVETICA, 10, Font.BOLD, BaseColor.BLACK)
    Private helvetica As New Font(Font.HELVETICA, 10, Font.NORMAL, BaseColor.BLACK)
    Private helveticaItalic As New iTextSharp.text.Font(iTextSharp.text.Font.HELVETICA, 10, iTextSharp.text.Font.ITALIC, BaseColor.BLACK)
    Private helveticaBoldItalic As New iTextSharp.text.Font(iTextSharp.text.Font.HELVETICA, 10, iTextSharp.text.Font.BOLDITALIC, BaseColor.BLACK)

    ''' <summary>
    ''' Drawing routines pick one of these and pass their own point size, usually a base size times
    ''' Ech. The font's 10 pt size does not carry over.
    ''' </summary>
    Private bf_helv_bold As BaseFont = helveticaBold.GetCalculatedBaseFont(False)
    Private bf_helv As BaseFont = helvetica.GetCalculatedBaseFont(False)
    Private bf_helv_italic As BaseFont = helveticaItalic.GetCalculatedBaseFont(False)
    Private bf_helv_bold_italic As BaseFont = helveticaBoldItalic.GetCalculatedBaseFont(False)

    ''' <summary>
    ''' The Ration passed in becomes RationEnCours before any block is drawn, so all block routines
    ''' read the ration from that shared field, not from a parameter.
    ''' </summary>
    Public Sub ImprimerModele(ByVal newRation As Ration)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim fini As Boolean = False
        Dim j As Integer = 0
        Dim fs As FileStream = Nothing
        ' Default path. The loop below replaces it with whichever file name could actually be
        ' created.
        Dim nom As String = REP_TEMP & "file.pdf"

        ' Tries file.pdf, then file1.pdf, file2.pdf and so on, moving to the next suffix when
        ' creating the stream over an existing file throws, for example when a viewer still holds
        ' the previous report open. nom keeps the path that succeeded.
        While Not fini
            Try
                If j = 0 Then
                    fs = New FileStream(REP_TEMP & "file.pdf", FileMode.Create)
                    nom = REP_TEMP & "file.pdf"
                Else
                    fs = New FileStream(REP_TEMP & "file" & j & ".pdf", FileMode.Create)
                    nom = REP_TEMP & "file" & j & ".pdf"
                End If
                fini = True
            Catch ex As Exception
                ' Only a file that exists but cannot be overwritten is worth trying the next
                ' suffix. Any other failure, such as a missing folder, is reported here.
                If Not File.Exists(If(j = 0, REP_TEMP & "file.pdf", REP_TEMP & "file" & j & ".pdf")) Then
                    Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                    Exit Sub
                End If
                fini = False
                j += 1
            End Try
        End While


        ' The wait cursor is set only after a stream exists, so the early Exit Sub in the loop
        ' never leaves it stuck. Both final branches restore the arrow.
        Mouse.OverrideCursor = Cursors.Wait

        ' doc, pdfWriter and canvas are shared with every Imprimer routine. They must be assigned
        ' here, before the page loop, because those routines draw directly on canvas or add to
        ' doc.
        doc = New Document()
        pdfWriter = PdfWriter.GetInstance(doc, fs)
        doc.Open()
        canvas = pdfWriter.DirectContent
        RationEnCours = newRation

        Dim imageFond As Nullable(Of Boolean)

        ' Counts the layout pages that have no block. It is used both to decide when a new PDF
        ' page is needed and to detect a layout that is entirely empty.
        Dim nbPagesVides As Integer = 0

        ' j is reused as the layout page index 0 to 2. The file suffix it held is already kept in
        ' nom.
        For j = 0 To 2 'on imprime 3 pages

            ' Selects the blocks of this model for this page, restricted to the base technician
            ' and region codes. ToList runs the query once per page.
            Dim monModeleBoutons = (From mb In db.ModeleBouton _
                                    Where mb.Code_modele = RationEnCours.ModeleX.Code_modele And mb.Code_user = CODE_TECHNICIEN_BASE _
                                    And mb.Code_region_user = CODE_REGION_BASE _
                                    And mb.No_page = j _
                                    Select mb).ToList
            ' A block is drawn only when its code is in both lists: the codes allowed for the
            ' ration's production and the distinct codes returned by GetListeElements(False).
            Dim ListeCodes As List(Of Integer) = BoutonViewModel.GetListeCodesByProduction(RationEnCours.Code_production)
            Dim boutonsEnreg = BoutonViewModel.GetListeElements(False)
            Dim listBoutonsEnreg = (From bouton In boutonsEnreg Select bouton.Code_bouton).Distinct.ToList

            If monModeleBoutons.Count > 0 Then

                ' j - nbPagesVides is the number of non-empty pages already drawn, so a new PDF
                ' page starts only after one has content. Example: page 0 is empty (nbPagesVides =
                ' 1) and page 1 has blocks, so 1 - 1 = 0 and page 1 goes on the first PDF page. If
                ' page 2 also has blocks, 2 - 1 = 1 and NewPage is called.
                If j - nbPagesVides > 0 Then
                    doc.NewPage()
                End If

                ' The page background is drawn once per printed page, before that page's blocks.
                imageFond = RationEnCours.ModeleX.Image_fond
                ImprimerPage(imageFond)

                For Each monBouton In monModeleBoutons
                    If ListeCodes.Contains(monBouton.Code_bouton) Then
                        If listBoutonsEnreg.Contains(monBouton.Code_bouton) Then
                            ' Drawing routines receive the block returned by AjusterEchelle. The
                            ' Select still switches on the code of the block as loaded.
                            Dim monBoutonEchelle As ModeleBouton = AjusterEchelle(monBouton)
                            ' A code with no Case here, such as 39 or 48, draws nothing. Several
                            ' codes share ImprimerCamembert, which receives the block and so its
                            ' code. Pairs 6/51, 14/52 and 38/53 share the same routine.
                            Select Case monBouton.Code_bouton
                                Case 1 'entete
                                    ImprimerEntete(monBoutonEchelle, j)
                                Case 2 'commentaire
                                    ImprimerCommentaire(monBoutonEchelle, j)
                                Case 3 'Blabla
                                    ImprimerBlabla(monBoutonEchelle, j)
                                Case 4 'Blabla
                                    ImprimerBlabla(monBoutonEchelle, j)
                                Case 5 'Ration commune
                                    ImprimerRationCommune(monBoutonEchelle, j)
                                Case 6, 51 'Complémentation individuelle
                                    ImprimerComplementationIndividuelle(monBoutonEchelle, j)
                                Case 7 'camembert energetique vl
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 8 'camembert energetique Tl
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 9 'camembert energetique Js
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 10 'production permise
                                    ImprimerVerilait(monBoutonEchelle, j, Nothing)
                                Case 11 'émissions de CO2
                                    ImprimerCO2(monBoutonEchelle, j)
                                Case 12 'cr7
                                    ImprimerProductionPermise(monBoutonEchelle, j, Nothing)
                                Case 13
                                    ImprimerIndiceDeStructure(monBoutonEchelle, j)
                                Case 14, 52 ' bouton ration selectionnée
                                    ImprimerRationSelectionne(monBoutonEchelle, j)
                                Case 15
                                    ImprimerCristalSystem(monBoutonEchelle, j)
                                Case 16
                                    ImprimerGMQPetit(monBoutonEchelle, j, Nothing)
                                Case 17
                                    ImprimerBilanRation(monBoutonEchelle, j, Nothing)
                                Case 18
                                    ImprimerAnalyse(monBoutonEchelle, j, True)
                                Case 19 '"Graphique Gr"
                                    ' Code 19 draws a pie chart when the Icownic flag is set and
                                    ' the GpH graph otherwise.
                                    If GestionInterfaces.ApplicationJalveLio.Icownic Then
                                        ImprimerCamembert(monBoutonEchelle, j)
                                    Else
                                        ImprimerGpH(monBoutonEchelle, j)
                                    End If

                                Case 20 'Indicateurs économiques VL
                                    ImprimerIndicateursEconomiques(monBoutonEchelle, j, Nothing)
                                Case 21 'Puissance du mix moyen avant/après
                                    ImprimerPuissanceToni(monBoutonEchelle, j, Nothing)
                                Case 22 'Camembert équilibre N VL
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 23 'Camembert équilibre N JB
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 24 'Camembert équilibre N ovins
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 25 'Camembert équilibre N caprin
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 26 'Ration bovin
                                    ' Production code 20 has its own version of the bovine ration
                                    ' block.
                                    If RationEnCours.Code_production = 20 Then
                                        ImprimerRationBovin2020(monBoutonEchelle, j)
                                    Else
                                        ImprimerRationBovin(monBoutonEchelle, j)
                                    End If

                                Case 27 'Ration génisses adultes
                                    ImprimerRationGenisses(monBoutonEchelle, j)
                                Case 28 'Camembert CO2 VL
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 29 'Graph besoins VL
                                    ImprimerECMMSI(monBoutonEchelle, j, Nothing)
                                Case 30 'Besoins en eau
                                    ImprimerBesoinEnEau(monBoutonEchelle, j, Nothing)
                                Case 31 'Potentiel Colostral
                                    ImprimerPotentielColostral(monBoutonEchelle, j, Nothing)
                                Case 32 'camembert gaz à effet de serre bovin(42-45-46-47)
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 33 'camembert émissions GES caprin
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 34 'Taille des particules
                                    ImprimerTailleParticules(monBoutonEchelle, j, Nothing)
                                Case 35 'Optihibre
                                    ImprimerOptipHibre(monBoutonEchelle, j, Nothing)
                                Case 36
                                    ' This is the only routine in the dispatch called without the
                                    ' page index.
                                    ImprimerCommentaireOptipHibre(monBoutonEchelle)
                                Case 37
                                    ImprimerBandeauBas(monBoutonEchelle, j)
                                Case 38 'logo de l'appli
                                    ImprimerLogoAppli(monBoutonEchelle, j)
                                Case 40
                                    ImprimerNDF(monBoutonEchelle, j)
                                Case 41
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 42
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 43
                                    ImprimerBalance(monBoutonEchelle, j)
                                Case 44
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 45
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 46
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 47
                                    ImprimerCamembert(monBoutonEchelle, j)
                                Case 49
                                    ImprimerTemperature(monBoutonEchelle, j, Nothing)
                                Case 50
                                    ImprimerFibre(monBoutonEchelle, j)
                                Case 53
                                    ImprimerLogoAppli(monBoutonEchelle, j)
                            End Select
                        End If
                    End If
                Next
            Else
                nbPagesVides += 1
            End If

        Next

        ' When none of the three pages has blocks, nothing is drawn and the file is not shown.
        If nbPagesVides = 3 Then
            ' A document with no page cannot be closed (iTextSharp throws), so only the stream is
            ' closed to release the file.
            fs.Close()
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(Traduire("Le modèle est vide !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            ' Closing the document writes the remaining PDF structures. With the writer's default
            ' settings it also closes fs, so fs needs no separate Close on this branch.
            doc.Close()
            Mouse.OverrideCursor = Cursors.Arrow
            Try
                ' Opens the PDF with the program the shell associates with it. A failure is only
                ' logged, and the file stays in REP_TEMP.
                Process.Start(nom)
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            End Try
        End If
    End Sub

#Region "Methodes appelees par ImprimerModele"


    ''' <summary>
    ''' Draws the amino-acid block in one of two layouts chosen by the Icownic flag. One layout has
    ''' a title, a half-scale pie chart, a balance image and two labelled value columns. The other
    ''' has a title and, for each of the two nutrients, a bar pair comparing intake with need.
    ''' Positions are the block's Xpos/Ypos plus offsets scaled by Ech.
    ''' </summary>
    Private Sub ImprimerBalance(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim FontSize As Single
            Dim titre As String
            Dim largeurPage As Single

            ' Calculation data for this page. The else branch reads its Apports and Besoins
            ' values. The first branch hands it to BalanceView.
            Dim myDonnees As DonneesCalcul = RenvoieDonneesModele(noPage, True)

            Dim rect As iTextSharp.text.Rectangle = New iTextSharp.text.Rectangle(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos), ConvertX(myBouton.Xpos) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech, ConvertY(myBouton.Ypos) - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech)
            rect.BackgroundColor = New BaseColor(255, 255, 255)
            rect.BorderWidth = myBouton.Ech
            rect.BorderColor = BaseColor.BLACK
            rect.Border = iTextSharp.text.Rectangle.LEFT_BORDER Or iTextSharp.text.Rectangle.RIGHT_BORDER Or iTextSharp.text.Rectangle.BOTTOM_BORDER Or iTextSharp.text.Rectangle.TOP_BORDER
            If DEVELOPPEUR Then
            End If

            'Titre
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                titre = Traduire("Balance acides aminés", False, False, "")
                ' The font is set before measuring, because GetEffectiveStringWidth uses the
                ' canvas's current font and size. FontSize is converted to millimetres so the
                ' baseline sits one font height below Ypos.
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech) 'taille de police
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech) 'taille de police
                largeurPage = iTextSharp.text.Utilities.PointsToMillimeters((canvas.GetEffectiveStringWidth(titre, True))) 'largeur de la page
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + FontSize), 0)
                'son camembert
                Dim myBoutonCamembert As New ModeleBouton
                ' The pie chart is drawn from a copy, so the caller's block keeps its own Echelle.
                ' Halving Echelle shrinks the pie. The offsets use the parent's Ech, placing the
                ' pie at Xpos + 23·Ech and Ypos + 10·Ech.
                myBoutonCamembert.CopyFrom(myBouton)
                myBoutonCamembert.Echelle = myBouton.Echelle * 0.5
                myBoutonCamembert.Xpos = myBouton.Xpos + 23 * myBouton.Ech
                myBoutonCamembert.Ypos = myBouton.Ypos + 10 * myBouton.Ech
                ImprimerCamembert(myBoutonCamembert, noPage)

                Dim image As Uri = New Uri(REP_APPLI + "/Images/Icownic/balance-grise.png", UriKind.Absolute)
                Dim imgFond As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(image)
                ' The fit box is 50·Ech mm wide, with a height taken from the image's own aspect
                ' ratio, so the image is sized by width. Example: a 400×200 image at Ech 1 gets a
                ' box of about 141.7 × 70.9 pt and fills it exactly.
                imgFond.ScaleToFit(iTextSharp.text.Utilities.MillimetersToPoints(50 * myBouton.Ech), iTextSharp.text.Utilities.MillimetersToPoints(50 * myBouton.Ech) * CSng(imgFond.Height) / CSng(imgFond.Width))
                Dim Y As Single = imgFond.ScaledHeight
                ' SetAbsolutePosition places the image by its lower-left corner. Adding the scaled
                ' height, converted to millimetres, to the 32·Ech offset puts the image's top edge
                ' near Ypos + 32·Ech in layout terms.
                imgFond.SetAbsolutePosition(ConvertX(myBouton.Xpos + 17 * myBouton.Ech), ConvertY(myBouton.Ypos + 32 * myBouton.Ech + iTextSharp.text.Utilities.PointsToMillimeters(Y)))
                doc.Add(imgFond)

                'la donnée Lysdi 
                Dim myBalanceV As New BalanceView
                ' Rafraichit must run before ValeurLysdi, ValeurMetdi and ValeurUnite are read
                ' below.
                myBalanceV.Rafraichit(RationEnCours, myDonnees)

                titre = GestionDonnees.RenvoieNom(20, "NUTRIMENT", "", "", "", False, True, False, "")
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(10 * myBouton.Ech) 'taille de police
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech) 'taille de police
                largeurPage = iTextSharp.text.Utilities.PointsToMillimeters((canvas.GetEffectiveStringWidth(titre, True))) 'largeur de la page
                ' Centres the text on Xpos + 26·Ech by subtracting half its measured width.
                ' Example: a 12 mm wide label at Ech 1 starts at Xpos + 20. Name, value and unit
                ' go on rows offset 81, 76 and 86·Ech.
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos + 16 * myBouton.Ech + 10 * myBouton.Ech - largeurPage / 2), ConvertY(myBouton.Ypos + FontSize + 81 * myBouton.Ech), 0)

                titre = myBalanceV.ValeurLysdi
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(10 * myBouton.Ech) 'taille de police
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech) 'taille de police
                largeurPage = iTextSharp.text.Utilities.PointsToMillimeters((canvas.GetEffectiveStringWidth(titre, True))) 'largeur de la page
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos + 16 * myBouton.Ech + 10 * myBouton.Ech - largeurPage / 2), ConvertY(myBouton.Ypos + FontSize + 76 * myBouton.Ech), 0)

                titre = myBalanceV.ValeurUnite
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(10 * myBouton.Ech) 'taille de police
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech) 'taille de police
                largeurPage = iTextSharp.text.Utilities.PointsToMillimeters((canvas.GetEffectiveStringWidth(titre, True))) 'largeur de la page
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos + 16 * myBouton.Ech + 10 * myBouton.Ech - largeurPage / 2), ConvertY(myBouton.Ypos + FontSize + 86 * myBouton.Ech), 0)

                'la donnee métionine
                titre = GestionDonnees.RenvoieNom(21, "NUTRIMENT", "", "", "", False, True, False, "")
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(10 * myBouton.Ech) 'taille de police
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech) 'taille de police
                largeurPage = iTextSharp.text.Utilities.PointsToMillimeters((canvas.GetEffectiveStringWidth(titre, True))) 'largeur de la page
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos + 49 * myBouton.Ech + 10 * myBouton.Ech - largeurPage / 2), ConvertY(myBouton.Ypos + FontSize + 81 * myBouton.Ech), 0)

                titre = myBalanceV.ValeurUnite
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(10 * myBouton.Ech) 'taille de police
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech) 'taille de police
                largeurPage = iTextSharp.text.Utilities.PointsToMillimeters((canvas.GetEffectiveStringWidth(titre, True))) 'largeur de la page
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos + 49 * myBouton.Ech + 10 * myBouton.Ech - largeurPage / 2), ConvertY(myBouton.Ypos + FontSize + 86 * myBouton.Ech), 0)

                titre = myBalanceV.ValeurMetdi
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(10 * myBouton.Ech) 'taille de police
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech) 'taille de police
                largeurPage = iTextSharp.text.Utilities.PointsToMillimeters((canvas.GetEffectiveStringWidth(titre, True))) 'largeur de la page
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos + 49 * myBouton.Ech + 10 * myBouton.Ech - largeurPage / 2), ConvertY(myBouton.Ypos + FontSize + 76 * myBouton.Ech), 0)
            Else
                Dim currentProd As Production = ProductionViewModel.GetElementByCode(RationEnCours.Code_production)
                Dim graph As New GraphApportsBesoinsView
                ' The graph is refreshed only to borrow the fill colours of its graphLysdi and
                ' graphMetdi bars below.
                graph.Rafraichit(myDonnees, RationEnCours.CorrectionViewModel.CorrectionsCalcul, RationEnCours.Code_production, RationEnCours)
                'les titre
                titre = Traduire("Diagnostic acides aminés", False, False, "")
                canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech) 'taille de police
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech) 'taille de police
                AddTextAligned(0, titre, ConvertX(myBouton.Xpos + 10 * myBouton.Ech), ConvertY(myBouton.Ypos + FontSize), 0)
                'Lysdi
                Dim RectFill As Windows.Media.Color
                Dim taux As Single
                'titre
                Dim x As Single = myBouton.Xpos + 3 * myBouton.Ech
                Dim y As Single = myBouton.Ypos + 2 * myBouton.Ech

                titre = GestionDonnees.RenvoieNom(20, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION")
                canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech) 'taille de police
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech) 'taille de police
                AddTextAligned(2, titre, ConvertX(myBouton.Xpos + 9 * myBouton.Ech), ConvertY(y + 7 * myBouton.Ech + FontSize), 0)

                RectFill = graph.graphLysdi.RectFill.Color
                ' taux is intake divided by need. The upper bar is 25·Ech·taux long and capped at
                ' 40·Ech, so 100 % fills the 25·Ech reference and the cap is reached at 160 %.
                ' Example: intake 180 and need 150 give taux 1.2, so a 30·Ech bar.
                taux = myDonnees.Apports.Lysdi / myDonnees.Besoins.Lysdi
                DrawRoundRectangle(ConvertX(x + 10 * myBouton.Ech), ConvertY(y + 5 * myBouton.Ech), ConvertX(x + 10 * myBouton.Ech + Math.Min(25 * myBouton.Ech * taux, 40 * myBouton.Ech)), _
                            ConvertY(y + 5 * myBouton.Ech + 4 * myBouton.Ech), myBouton.Ech, RectFill, Windows.Media.Color.FromRgb(230, 230, 230))
                ' A fixed 25·Ech light-blue bar drawn under the intake bar stands for the need, so
                ' the two lengths can be compared directly.
                DrawRoundRectangle(ConvertX(x + 10 * myBouton.Ech), ConvertY(y + 5 * myBouton.Ech + 4 * myBouton.Ech), ConvertX(x + 10 * myBouton.Ech + 25 * myBouton.Ech), _
                            ConvertY(y + 5 * myBouton.Ech + 8 * myBouton.Ech), myBouton.Ech, Windows.Media.Color.FromRgb(166, 216, 255), Windows.Media.Color.FromRgb(230, 230, 230))

                ' The "##0" format shows intake and need as whole numbers. These labels are
                ' written over the two bars they describe.
                titre = Traduire("apport : ", False, False, "") & Format(myDonnees.Apports.Lysdi, "##0")
                canvas.SetFontAndSize(bf_helv, 8 * myBouton.Ech) 'taille de police
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(8 * myBouton.Ech) 'taille de police
                AddTextAligned(0, titre, ConvertX(x + 12 * myBouton.Ech), ConvertY(y + 5 * myBouton.Ech + FontSize), 0)
                titre = Traduire("besoin : ", False, False, "") & Format(myDonnees.Besoins.Lysdi, "##0")
                AddTextAligned(0, titre, ConvertX(x + 12 * myBouton.Ech), ConvertY(y + 9 * myBouton.Ech + FontSize), 0)

                'métionine
                titre = GestionDonnees.RenvoieNom(21, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION")
                canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech) 'taille de police
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech) 'taille de police
                AddTextAligned(2, titre, ConvertX(myBouton.Xpos + 9 * myBouton.Ech), ConvertY(y + 15 * myBouton.Ech + FontSize), 0)

                RectFill = graph.graphMetdi.RectFill.Color
                taux = myDonnees.Apports.Metdi / myDonnees.Besoins.Metdi
                DrawRoundRectangle(ConvertX(x + 10 * myBouton.Ech), ConvertY(y + 5 * myBouton.Ech + 8 * myBouton.Ech), ConvertX(x + 10 * myBouton.Ech + Math.Min(25 * myBouton.Ech * taux, 40 * myBouton.Ech)), _
                            ConvertY(y + 5 * myBouton.Ech + 12 * myBouton.Ech), myBouton.Ech, RectFill, Windows.Media.Color.FromRgb(230, 230, 230))
                DrawRoundRectangle(ConvertX(x + 10 * myBouton.Ech), ConvertY(y + 5 * myBouton.Ech + 12 * myBouton.Ech), ConvertX(x + 10 * myBouton.Ech + 25 * myBouton.Ech), _
                            ConvertY(y + 5 * myBouton.Ech + 16 * myBouton.Ech), myBouton.Ech, Windows.Media.Color.FromRgb(166, 216, 255), Windows.Media.Color.FromRgb(230, 230, 230))
                titre = Traduire("apport : ", False, False, "") & Format(myDonnees.Apports.Metdi, "##0")
                canvas.SetFontAndSize(bf_helv, 8 * myBouton.Ech) 'taille de police
                FontSize = iTextSharp.text.Utilities.PointsToMillimeters(8 * myBouton.Ech) 'taille de police
                AddTextAligned(0, titre, ConvertX(x + 12 * myBouton.Ech), ConvertY(y + 13 * myBouton.Ech + FontSize), 0)
                titre = Traduire("besoin : ", False, False, "") & Format(myDonnees.Besoins.Metdi, "##0")
                AddTextAligned(0, titre, ConvertX(x + 12 * myBouton.Ech), ConvertY(y + 17 * myBouton.Ech + FontSize), 0)
            End If
        Catch ex As Exception
            ' A failure inside this block is logged and swallowed, so ImprimerModele carries on
            ' with the next block.
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Draws three stacked 14 pt text lines, the first one bold, and a fibre icon 10·Ech mm wide
    ''' under them. Each line's baseline is one more FontSize below Ypos. Example: 14 pt is about
    ''' 4.94 mm, so at Ech 1 the baselines fall at about 4.9, 9.9 and 14.8 mm.
    ''' </summary>
    Private Sub ImprimerNDF(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim FontSize As Single
            Dim titre As String
            Dim myDonnees As DonneesCalcul = RenvoieDonneesModele(noPage, True)
            titre = Traduire("Fibre", False, False, "")
            FontSize = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech) 'taille de police
            canvas.SetFontAndSize(bf_helv_bold, 14 * myBouton.Ech) 'taille de police
            AddTextAligned(0, titre, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + FontSize), 0)

            titre = Traduire("Digestibilité", False, False, "")
            FontSize = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech) 'taille de police
            canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech) 'taille de police
            AddTextAligned(0, titre, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + FontSize * 2), 0)

            titre = Traduire("dNDF (%)", False, False, "")
            FontSize = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech) 'taille de police
            canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech) 'taille de police
            AddTextAligned(0, titre, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + FontSize * 3), 0)

            Dim image As Uri = New Uri(REP_APPLI + "/Images/Icownic/fibre.png", UriKind.Absolute)
            Dim imgFond As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(image)
            imgFond.ScaleToFit(iTextSharp.text.Utilities.MillimetersToPoints(10 * myBouton.Ech), iTextSharp.text.Utilities.MillimetersToPoints(10 * myBouton.Ech) * CSng(imgFond.Height) / CSng(imgFond.Width))
            Dim Y As Single = imgFond.ScaledHeight
            ' Adding the scaled height places the icon's top near Ypos + 4·FontSize, one line
            ' below the last text line, and 5·Ech in from Xpos.
            imgFond.SetAbsolutePosition(ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + FontSize * 4 + iTextSharp.text.Utilities.PointsToMillimeters(Y)))
            doc.Add(imgFond)

        Catch ex As Exception
            ' Errors are logged and swallowed, so the rest of the report still gets drawn.
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub
#End Region
End Module
