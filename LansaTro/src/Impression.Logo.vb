' Draws button logos and labelled rounded boxes onto a PDF page through the module's shared
' iTextSharp document and canvas. Callers place things in millimetres measured from the top-left
' corner, and ConvertX and ConvertY turn these into the points from the bottom-left corner that
' iTextSharp uses. Logo sizes come from the application's own button record in db, falling back to
' the button's BoutonX values. AjusterEchelle turns percentage positions into page millimetres on
' a copy of the button. Both drawing routines catch their exceptions and log them, so printing
' goes on.
Imports LansaTro.Constantes
Imports LansaTro.Declarations
Imports LansaTro.GestionApplication
Imports System.Data.Linq.SqlClient
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Reflection
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.Utilities

Partial Module Impression
#Region "Impression Logo"

    ''' <summary>
    ''' Returns the logo width as a percentage of page width. The application record is matched on
    ''' application, button and illustration. If BoutonX is Nothing the result is 0, even when the
    ''' application record gave a width.
    ''' </summary>
    Private Function RenvoieLargeur(ByVal myBouton As ModeleBouton) As Integer
        Dim Largeur As Integer
        Dim bouApplAdel As BoutonApplicationJalvelio
        ' A button with no illustration is matched against the record whose illustration code is
        ' 0.
        If IsNothing(myBouton.Code_illustration) Then
            bouApplAdel = db.BoutonApplicationJalvelio.FirstOrDefault(Function(ba) ba.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And ba.Code_bouton = myBouton.Code_bouton And _
                                                           ba.Code_illustration = 0)
        Else
            bouApplAdel = db.BoutonApplicationJalvelio.FirstOrDefault(Function(ba) ba.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And ba.Code_bouton = myBouton.Code_bouton And _
                                                           ba.Code_illustration = myBouton.Code_illustration)
        End If
        If Not IsNothing(bouApplAdel) Then
            ' Val reads the leading number of the text, and a non-numeric value gives 0, which
            ' sends the width to the BoutonX fallback below. The Double is rounded into the
            ' Integer, so "12.5" becomes 12.
            Largeur = Val(bouApplAdel.Largeur_pc)
        End If
        If IsNothing(myBouton.BoutonX) Then Return 0
        If Largeur = 0 Then
            Largeur = Val(myBouton.BoutonX.Largeur_pc)
        End If
        Return Largeur
    End Function


    ''' <summary>
    ''' Same lookup as RenvoieLargeur for the height percentage. Here the application height is kept
    ''' when BoutonX is missing.
    ''' </summary>
    Private Function RenvoieHauteur(ByVal myBouton As ModeleBouton) As Integer
        Dim Hauteur As Integer
        Dim bouApplAdel As BoutonApplicationJalvelio
        If IsNothing(myBouton.Code_illustration) Then
            bouApplAdel = db.BoutonApplicationJalvelio.FirstOrDefault(Function(ba) ba.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
                                                               ba.Code_bouton = myBouton.Code_bouton And _
                                                               ba.Code_illustration = 0)
        Else
            bouApplAdel = db.BoutonApplicationJalvelio.FirstOrDefault(Function(ba) ba.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
                                                           ba.Code_bouton = myBouton.Code_bouton And _
                                                           ba.Code_illustration = myBouton.Code_illustration)
        End If
        If Not IsNothing(bouApplAdel) Then
            Hauteur = Val(bouApplAdel.Hauteur_pc)
        End If
        ' A missing or empty application height falls back to BoutonX when it is present.
        If IsNothing(myBouton.BoutonX) Then Return Hauteur
        If Hauteur = 0 Then
            Hauteur = Val(myBouton.BoutonX.Hauteur_pc)
        End If
        Return Hauteur
    End Function


    ''' <summary>
    ''' Draws the button's illustration image, with its width sized from RenvoieLargeur and its
    ''' top-left corner at the button position.
    ''' </summary>
    Private Sub ImprimerLogoAppli(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Dim Adresse As Uri
        EcritFunctionName(MethodInfo.GetCurrentMethod)

        Try
            ' Buttons with no illustration code draw nothing.
            If IsNothing(myBouton.Code_illustration) Then Exit Sub
            If IsNothing(myBouton.IllustrationX) Then
                ' The illustration is loaded only once and stored on the button for later calls.
                myBouton.IllustrationX = db.Illustration.Where(Function(f) f.Code_illustration = myBouton.Code_illustration).Select(Function(f) f).SingleOrDefault()
            End If
            If IsNothing(myBouton.IllustrationX.Fichier_illustration) Then
                ' With no file name, GetURL gives the image address. A Nothing address draws
                ' nothing.
                Adresse = GetURL()
                If IsNothing(Adresse) Then Exit Sub
            Else
                Adresse = New Uri(REP_APPLI & "/Images/Logos/" & myBouton.IllustrationX.Fichier_illustration, UriKind.Absolute)
            End If
            Dim jpg As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(Adresse)
            ' The width limit is the width percentage of the page, times Ech. For example, 20% of
            ' a 595 pt page at Ech 1 gives 119 pt. The height limit keeps the image's ratio at
            ' full page width, so width sets the size unless the percentage times Ech passes 100.
            jpg.ScaleToFit((RenvoieLargeur(myBouton) * doc.PageSize.Width * myBouton.Ech) / 100, doc.PageSize.Width * jpg.Height / jpg.Width)
            ' SetAbsolutePosition places the bottom-left corner. Adding the scaled height in mm to
            ' Ypos makes Ypos the image's top edge.
            jpg.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + iTextSharp.text.Utilities.PointsToMillimeters(jpg.ScaledHeight)))

            doc.Add(jpg)
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a grey rounded box holding the text. When afficherLogo is set, it also draws, to the
    ''' left of the box, the application or company name and a production pictogram.
    ''' </summary>
    Private Sub ImprimerLogo(ByVal myBouton As ModeleBouton, ByVal texte As String, Optional ByVal fontSize As Single = 0, Optional ByVal afficherLogo As Boolean = True)
        EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim _lg As Single
        Try
            ' The default font size is 14 pt scaled by the button's Ech.
            If fontSize = 0 Then fontSize = 14 * myBouton.Ech
            canvas.SetFontAndSize(bf_helv_bold_italic, fontSize)
            ' The printed text width in mm sets the box length.
            _lg = PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))

            Dim dec As Single = 0
            If afficherLogo Then
                ' The 18 mm shift leaves room for the name and pictogram block on the left.
                dec = 18
            Else
                dec = 0
            End If
            ' The box runs from dec to dec+17+text width, scaled, and is 10 mm high scaled. Since
            ' the text starts at dec+8.5, this leaves 8.5 mm on each side. For example, at Ech 1
            ' with the logo and 40 mm of text, the box spans Xpos+18 to Xpos+75.
            DrawRoundRectangle(ConvertX(myBouton.Xpos + dec * myBouton.Ech), ConvertY(myBouton.Ypos), ConvertX(myBouton.Xpos + (dec + 17) * myBouton.Ech + _lg), ConvertY(myBouton.Ypos + 10 * myBouton.Ech), myBouton.Ech, System.Windows.Media.Color.FromRgb(230, 230, 230), System.Windows.Media.Color.FromRgb(0, 0, 0))
            canvas.SetFontAndSize(bf_helv_bold_italic, fontSize)
            Dim _ht As Single = PointsToMillimeters(fontSize)
            ' The baseline sits 2.5 mm plus one font height below the box top.
            AddTextAligned(0, texte, ConvertX(myBouton.Xpos + (dec + 8.5) * myBouton.Ech), ConvertY(myBouton.Ypos + 2.5 * myBouton.Ech + _ht), 0)

            If afficherLogo Then

                canvas.SetFontAndSize(bf_helv_bold_italic, 6 * myBouton.Ech)
                _ht = PointsToMillimeters(6 * myBouton.Ech)

                texte = NOM_APPLI
                ' Presentation code 2 shows the company name instead of NOM_APPLI.
                If GestionInterfaces.ApplicationJalveLio.Code_presentation = 2 Then texte = GestionInterfaces.ApplicationJalveLio.Societe
                AddTextAligned(0, texte, ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + 3 * myBouton.Ech + _ht), 0)
                Dim cheminImage As String
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    cheminImage = ProductionPermiseIcownicView.RenvoieImageByCodeProduction(RationEnCours.Code_production)
                Else
                    ' nomImage is not reset here, so a workshop code outside 1 to 7 reuses
                    ' whatever value it already held.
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
                    cheminImage = REP_APPLI & "/Images/Picto/" & nomImage & "60.jpg"
                End If
                ' A missing picture file just leaves out the pictogram, without an error.
                If File.Exists(cheminImage) Then
                    Dim Adresse As New Uri(cheminImage, UriKind.Absolute)
                    Dim jpg As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(Adresse)
                    ' The pictogram is fitted into a square 10 mm high scaled, keeping its ratio.
                    jpg.ScaleToFit(MillimetersToPoints(10 * myBouton.Ech), MillimetersToPoints(10 * myBouton.Ech))
                    jpg.SetAbsolutePosition(ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + 6 * myBouton.Ech + iTextSharp.text.Utilities.PointsToMillimeters(jpg.ScaledHeight)))
                    doc.Add(jpg)
                End If
            End If
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try

    End Sub
    ''' <summary>
    ''' Flips the axis and converts units. On an 842 pt page, y = 10 mm gives 842 − 28.35 = 813.65
    ''' pt.
    ''' </summary>
    Private Function ConvertY(ByVal y As Single) As Single
        Return doc.PageSize.Height - MillimetersToPoints(y)
    End Function

    ''' <summary>
    ''' X needs only the unit change, because both systems start at the left edge.
    ''' </summary>
    Private Function ConvertX(ByVal x As Single) As Single
        Return MillimetersToPoints(x)
    End Function


    ''' <summary>
    ''' Returns a copy of the button, so the caller's percentages stay as they were. Xpos and Ypos
    ''' become millimetres: 98% and 96% of the page plus a 5 mm margin. For example, Xpos 50 on a
    ''' 210 mm page gives 105, then 102.9 + 5 = 107.9, stored as 108.
    ''' </summary>
    Private Function AjusterEchelle(ByVal myBouton As ModeleBouton)
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim newBouton = New ModeleBouton
        newBouton.CopyFrom(myBouton)

        newBouton.Xpos = CInt(Math.Round(Math.Round(newBouton.Xpos * iTextSharp.text.Utilities.PointsToMillimeters(doc.PageSize.Width) / 100, 0)) * 0.98 + 5)
        ' Button code 37 is mapped over the full height with no margin.
        If newBouton.Code_bouton <> 37 Then
            newBouton.Ypos = CInt(Math.Round(Math.Round(newBouton.Ypos * iTextSharp.text.Utilities.PointsToMillimeters(doc.PageSize.Height) / 100, 0)) * 0.96 + 5)
        Else
            newBouton.Ypos = CInt(Math.Round(Math.Round(newBouton.Ypos * iTextSharp.text.Utilities.PointsToMillimeters(doc.PageSize.Height) / 100, 0)))
        End If

        ' Only buttons that have characteristic 13 get their Echelle cut to 98%.
        Dim nbEch As Integer = (From ech As CaracteristiqueBouton In db.CaracteristiqueBouton Where ech.Code_caracteristique = 13 And ech.Code_bouton = myBouton.Code_bouton Select ech).Count
        If nbEch = 0 Then
            Return newBouton
        End If
        newBouton.Echelle = newBouton.Echelle * 0.98
        Return newBouton
    End Function
    ''' <summary>
    ''' Returns parameter 1 of the breeder's workshop, as recorded under the base technician and
    ''' region, or 0 when none exists. SingleOrDefault throws if several rows match.
    ''' </summary>
    Function RenvoieNbTetesAtelierEleveur(ByVal codeEleveur As Long, ByVal codeAtelier As Integer) As Integer
        EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim parametre As ParametreAtelierElevage = (From par As ParametreAtelierElevage In db.ParametreAtelierElevage Where par.Code_eleveur = codeEleveur And _
                             par.Code_user = CODE_TECHNICIEN_BASE And _
                             par.Code_region_user = CODE_REGION_BASE And _
                             par.Code_atelier = codeAtelier And par.Code_parametre = 1 Select par).SingleOrDefault()

        If Not IsNothing(parametre) Then Return parametre.Valeur

        Return 0
    End Function

#End Region

End Module
