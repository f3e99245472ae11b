' Builds a landscape A4 PDF that sets two rations side by side and then opens it with the system's
' default handler. It first finds a temp file name it can create, then draws an optional logo, a
' translated title and the farm name. Next it draws each comparison indicator of the principal
' ration twice, at positions read from the IndicateurProductionComparaison table. Each ration's
' table, balance and water needs follow, with the alternative placed further right. The
' module-level doc, pdfWriter and canvas are set before any drawing, and RationEnCours is switched
' before each drawing call so that call works on the intended ration.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf


Partial Module Impression


    ''' <summary>
    ''' Draws one page for two rations. The indicator list and the farm name come only from
    ''' newRationPrincipal, and newrationAlternative supplies only the second set of drawings.
    ''' </summary>
    Public Sub ImprimerComparaison(newRationPrincipal As Ration, newrationAlternative As Ration)


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' fichier always holds the path of the stream that opened, and the report is launched from
        ' it at the end.
        Dim insert_ok As Boolean = False
        Dim increment As Integer = 0
        Dim fs As FileStream = Nothing
        Dim fichier = REP_TEMP & "file.pdf"

        ' Tries file.pdf, then file1.pdf, file2.pdf and so on, until a FileStream can be created.
        ' A file that exists but cannot be overwritten, such as an earlier report still held open
        ' by a viewer, moves on to the next number. Any other failure, such as a missing folder,
        ' is reported and nothing is printed.
        While Not insert_ok
            Try
                If increment = 0 Then
                    fs = New FileStream(REP_TEMP & "file.pdf", FileMode.Create)
                    fichier = REP_TEMP & "file.pdf"

                Else
                    fs = New FileStream(REP_TEMP & "file" & increment & ".pdf", FileMode.Create)
                    fichier = REP_TEMP & "file" & increment & ".pdf"

                End If
                insert_ok = True
            Catch ex As Exception
                ' Exit Sub happens before the wait cursor is set and before the Try/Finally, so
                ' there is no cursor or stream to restore at this point.
                If Not File.Exists(If(increment = 0, REP_TEMP & "file.pdf", REP_TEMP & "file" & increment & ".pdf")) Then
                    Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                    Exit Sub
                End If
                insert_ok = False
                increment = increment + 1
            End Try
        End While
        ' The wait cursor is put back to the arrow in the Finally below, even when a drawing call
        ' throws.
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        Try
        ' Rotating A4 gives a landscape page of 842 by 595 points. Every centring calculation
        ' below uses this width.
        doc = New Document(PageSize.A4.Rotate())

        ' Initialisation du gestionnaire d'écriture
        pdfWriter = pdf.PdfWriter.GetInstance(doc, fs)

        ' Ouverture du document
        doc.Open()

        ' Initialisation de PDFContentByte
        canvas = pdfWriter.DirectContent

        ' Creation d'une page
        doc.NewPage()
        ' When GetURL returns Nothing, the page has no logo and the rest of the layout does not
        ' change.
        Dim url As Uri = GetURL()
        'Ajout du logo
        If Not IsNothing(url) Then
            Dim image As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(url)
            ' ScaleToFit keeps the aspect ratio. The height bound is the page width times the
            ' image's height over its width, so the width bound always applies. For example, a
            ' 1000 by 200 image becomes 842 by 168.4 and is placed at x 0, y 0.
            image.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * image.Height / image.Width)
            image.SetAbsolutePosition((doc.PageSize.Width - image.ScaledWidth) / 2, 0)
            doc.Add(image)
        End If


        'Titre centrer
        Dim text As String

        text = Traduire("Comparaison de 2 rations", False, False, "")


        ' Initialisation des positions
        canvas.SetFontAndSize(bf_helv, 28)
        ' The font size converted to millimetres is added to the 3 mm top offset. This lowers the
        ' baseline by about one line height, so the title is not cut off at the top edge.
        Dim largeurTexteMM As Single = Utilities.PointsToMillimeters(28)

        'calcul de la position en fonction du Texte pour étre centré'
        Dim textWidth As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(text, True))

        ' Centring is worked out in millimetres before ConvertX. On a 297 mm wide page, a 100 mm
        ' wide title starts at (297 - 100) / 2 = 98.5 mm.
        AddTextAligned(0, text, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - textWidth) / 2), ConvertY(3 + largeurTexteMM), 0)

        'Nom de l'exploitation Sous le titre centrer
        text = newRationPrincipal.EleveurX.Nom_exploitation
        ' Initialisation des positions
        canvas.SetFontAndSize(bf_helv, 13)
        largeurTexteMM = Utilities.PointsToMillimeters(13)

        'calcul de la position en fonction du Texte pour étre centré'
        textWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(text, True))

        ' Same centring as the title, at 13 points and 16 mm down. Only the principal ration's
        ' farm name is printed.
        AddTextAligned(0, text, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - textWidth) / 2), ConvertY(16 + largeurTexteMM), 0)

        'Logo Main
        Try
            ' Dir returns an empty string when the file is missing, so the logo is skipped. Any
            ' failure while loading it is logged, and the report goes on without it.
            If Dir(REP_APPLI & "/Images/Logos/Main.jpg", vbNormal) <> "" Then
                Dim urlMain As Uri = New Uri(REP_APPLI & "/Images/Logos/Main.jpg", UriKind.Absolute)
                Dim imageMain As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(urlMain)
                ' The height bound is 20 mm and the width bound is the matching width for that
                ' height. The logo therefore comes out 20 mm tall whatever its pixel size.
                imageMain.ScaleToFit(Utilities.MillimetersToPoints(20) * imageMain.Width / imageMain.Height, Utilities.MillimetersToPoints(20))
                imageMain.SetAbsolutePosition(ConvertX(0), ConvertY(0 + Utilities.PointsToMillimeters(imageMain.ScaledHeight)))
                doc.Add(imageMain)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        'Déclaration
        Dim modele As ModeleBouton = New ModeleBouton()
        ' These factors turn the table's X1/Y1/X2/Y2 values into the positions given to modele.
        ' For example, X1 = 400 gives 102.4, and for indicator 8 that becomes 92.4 after the -10
        ' shift.
        Dim ECHELLE_X As Single = 0.256F
        Dim ECHELLE_Y As Single = 0.3F
        ' Only the principal ration's list drives the loop. Codes 9, 10, 12, 14 and 17 match an
        ' empty case, and codes with no case at all also draw nothing.
        For Each ind In newRationPrincipal.IndicateurViewModel.ListeIndicateurComparaison


            'On impute la ration en cours pour que la prod soit calculé avec la bonne ration
            RationEnCours = newRationPrincipal
            Select Case ind.Code_indicateur
                Case 8
                    ' A row for the principal ration's race is tried first, and the race 0 row is
                    ' the fallback. SingleOrDefault throws if more than one row matches.
                    Dim user As IndicateurProductionComparaison = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = newRationPrincipal.Code_race Select ind_).SingleOrDefault()
                    If IsNothing(user) Then
                        user = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = 0 Select ind_).SingleOrDefault()
                    End If
                    ' Indicator 8's scale is read from the principal ration's options. The same
                    ' modele.Echelle is then used for both gauges, so they stay comparable.
                    modele.Echelle = RationEnCours.CorrectionViewModel.OptionCalcul.RenvoieEchelleComparaison()
                    modele.Xpos = user.X1 * ECHELLE_X - 10
                    modele.Ypos = user.Y1 * ECHELLE_Y
                    RationEnCours = newRationPrincipal
                    ImprimerProductionPermise(modele, 3, RationEnCours.EtapeEnCours)

                    RationEnCours = newrationAlternative
                    modele.Xpos = user.X2 * ECHELLE_X - 10
                    modele.Ypos = user.Y2 * ECHELLE_Y
                    ImprimerProductionPermise(modele, 3, RationEnCours.EtapeEnCours)
                Case 11
                    Dim user As IndicateurProductionComparaison = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = newRationPrincipal.Code_race Select ind_).SingleOrDefault()
                    If IsNothing(user) Then
                        user = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = 0 Select ind_).SingleOrDefault()
                    End If

                    ' Indicator 11 uses a fixed scale of 98 and shifts both gauges 5 right, where
                    ' indicator 8 shifted them 10 left.
                    modele.Echelle = 98
                    modele.Xpos = user.X1 * ECHELLE_X + 5
                    modele.Ypos = user.Y1 * ECHELLE_Y
                    RationEnCours = newRationPrincipal
                    ImprimerPuissanceToni(modele, 3, RationEnCours.EtapeEnCours)

                    RationEnCours = newrationAlternative
                    modele.Xpos = user.X2 * ECHELLE_X + 5
                    modele.Ypos = user.Y2 * ECHELLE_Y
                    ImprimerPuissanceToni(modele, 3, RationEnCours.EtapeEnCours)
                Case 13
                    Dim user As IndicateurProductionComparaison = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = newRationPrincipal.Code_race Select ind_).SingleOrDefault()
                    If IsNothing(user) Then
                        user = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = 0 Select ind_).SingleOrDefault()
                    End If
                    ' RationEnCours is the principal ration here. Its production code 31 selects
                    ' scale 150, and every other code selects 90, for both gauges.
                    If RationEnCours.Code_production = 31 Then
                        modele.Echelle = 150
                    Else
                        modele.Echelle = 90
                    End If
                    modele.Xpos = user.X1 * ECHELLE_X
                    modele.Ypos = user.Y1 * ECHELLE_Y
                    RationEnCours = newRationPrincipal
                    ImprimerGMQPetit(modele, 3, RationEnCours.EtapeEnCours)

                    RationEnCours = newrationAlternative
                    modele.Xpos = user.X2 * ECHELLE_X
                    modele.Ypos = user.Y2 * ECHELLE_Y
                    ImprimerGMQPetit(modele, 3, RationEnCours.EtapeEnCours)
                Case 15
                    Dim user As IndicateurProductionComparaison = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = RationEnCours.Code_race Select ind_).SingleOrDefault()
                    If IsNothing(user) Then
                        user = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = 0 Select ind_).SingleOrDefault()
                    End If
                    modele.Echelle = 60
                    modele.Xpos = user.X1 * ECHELLE_X
                    modele.Ypos = user.Y1 * ECHELLE_Y
                    RationEnCours = newRationPrincipal
                    ImprimerVerilait(modele, 3, RationEnCours.EtapeEnCours)

                    RationEnCours = newrationAlternative
                    modele.Xpos = user.X2 * ECHELLE_X
                    modele.Ypos = user.Y2 * ECHELLE_Y
                    ImprimerVerilait(modele, 3, RationEnCours.EtapeEnCours)
                Case 16
                    Dim user As IndicateurProductionComparaison = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = RationEnCours.Code_race Select ind_).SingleOrDefault()
                    If IsNothing(user) Then
                        user = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = 0 Select ind_).SingleOrDefault()
                    End If
                    modele.Echelle = 60
                    modele.Xpos = user.X1 * ECHELLE_X
                    modele.Ypos = user.Y1 * ECHELLE_Y
                    RationEnCours = newRationPrincipal
                    ImprimerECMMSI(modele, 3, RationEnCours.EtapeEnCours)

                    RationEnCours = newrationAlternative
                    modele.Xpos = user.X2 * ECHELLE_X
                    modele.Ypos = user.Y2 * ECHELLE_Y
                    ImprimerECMMSI(modele, 3, RationEnCours.EtapeEnCours)
                Case 18
                    Dim user As IndicateurProductionComparaison = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = RationEnCours.Code_race Select ind_).SingleOrDefault()
                    If IsNothing(user) Then
                        user = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = 0 Select ind_).SingleOrDefault()
                    End If
                    ' Each case sets its own fixed scale: 60 for codes 15 and 16, 200 here and 87
                    ' for code 27.
                    modele.Echelle = 200
                    modele.Xpos = user.X1 * ECHELLE_X
                    modele.Ypos = user.Y1 * ECHELLE_Y
                    RationEnCours = newRationPrincipal
                    ImprimerPotentielColostral(modele, 3, RationEnCours.EtapeEnCours)

                    RationEnCours = newrationAlternative
                    modele.Xpos = user.X2 * ECHELLE_X
                    modele.Ypos = user.Y2 * ECHELLE_Y
                    ImprimerPotentielColostral(modele, 3, RationEnCours.EtapeEnCours)
                Case 27
                    Dim user As IndicateurProductionComparaison = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = RationEnCours.Code_race Select ind_).SingleOrDefault()
                    If IsNothing(user) Then
                        user = (From ind_ In db.IndicateurProductionComparaison Where ind_.Code_indicateur = ind.Code_indicateur And ind_.Code_production = RationEnCours.Code_production And ind_.Code_race = 0 Select ind_).SingleOrDefault()
                    End If
                    modele.Echelle = 87
                    modele.Xpos = user.X1 * ECHELLE_X - 10
                    modele.Ypos = user.Y1 * ECHELLE_Y
                    RationEnCours = newRationPrincipal
                    ImprimerIndicateursEconomiques(modele, 3, RationEnCours.EtapeEnCours)

                    RationEnCours = newrationAlternative
                    ' Unlike the other indicators, code 27 offsets its two gauges differently: -10
                    ' for the principal ration and +5 for the alternative.
                    modele.Xpos = user.X2 * ECHELLE_X + 5
                    modele.Ypos = user.Y2 * ECHELLE_Y
                    ImprimerIndicateursEconomiques(modele, 3, RationEnCours.EtapeEnCours)

                Case 9
                Case 10
                Case 12
                Case 14
                Case 17
            End Select
        Next

        ' AjusterEchelle returns the model that is actually used, so its result must be assigned
        ' back before each drawing call. The two tables start at x 0 and x 69.
        modele.Echelle = 100
        modele.Xpos = 0
        modele.Ypos = 10
        modele = AjusterEchelle(modele)
        RationEnCours = newRationPrincipal
        Dim hautPrinci As Single = ImprimerTableauRation(modele, RationEnCours.EtapeEnCours, Traduire("Ration principale", False, False, ""))
        RationEnCours = newrationAlternative
        modele.Xpos = 69
        modele.Ypos = 10
        modele = AjusterEchelle(modele)
        ' hautPrinci keeps the taller of the two returned table heights. This keeps both balances
        ' below whichever table ends lower.
        hautPrinci = Math.Max(hautPrinci, ImprimerTableauRation(modele, RationEnCours.EtapeEnCours, Traduire("Ration alternative", False, False, "")))

        'Il met la moitié du tableau en dessous de l'autre
        Dim hauteurTableau As Integer = hautPrinci
        ' A taller table gets a smaller balance that starts lower. For example, a height of 62
        ' gives scale 120 at y 55, and a height of 30 gives scale 150 at y 45.
        If hautPrinci > 50 Then
            modele.Echelle = 120
            hauteurTableau = 50
        Else
            modele.Echelle = 150
            hauteurTableau = 40
        End If
        modele.Xpos = 0
        modele.Ypos = hauteurTableau + 5
        modele = AjusterEchelle(modele)
        RationEnCours = newRationPrincipal
        ImprimerBilanRation(modele, 3, RationEnCours.EtapeEnCours)
        RationEnCours = newrationAlternative
        modele.Xpos = 78
        modele.Ypos = hauteurTableau + 5
        modele = AjusterEchelle(modele)
        ImprimerBilanRation(modele, 3, RationEnCours.EtapeEnCours)

        ' The water-need gauges sit 5 units above the balances, at scale 60 and x 2 and 80.
        modele.Echelle = 60
        modele.Xpos = 2
        modele.Ypos = hauteurTableau


        modele = AjusterEchelle(modele)
        RationEnCours = newRationPrincipal
        ImprimerBesoinEnEau(modele, 3, RationEnCours.EtapeEnCours)
        RationEnCours = newrationAlternative
        modele.Xpos = 80
        modele.Ypos = hauteurTableau
        modele = AjusterEchelle(modele)
        ImprimerBesoinEnEau(modele, 3, RationEnCours.EtapeEnCours)

        ' Close writes the remaining PDF content through pdfWriter. It comes before the Finally
        ' disposes fs.
        doc.Close()
        Finally
            ' The file handle is released even when drawing throws. In that case the exception
            ' leaves the method here, and the viewer is not started.
            fs.Dispose()
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        End Try
        Try


            ' Starting the PDF path opens it with the default associated viewer. A failure is
            ' logged, and the file remains in REP_TEMP.
            Process.Start(fichier)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

End Module
