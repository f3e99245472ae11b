' Draws a structure-index gauge onto the PDF at the button's position, with every coordinate in
' millimetres scaled by the button's Ech and passed through ConvertX/ConvertY. It draws labels and
' a bordered empty bar, then a blue fill sized by nutrient 12, then a triangle marker for the
' recommendation. The marker's position depends on the production PL.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Module Impression
    'bleu 166 216 255   gris 229 229 229



    Private Sub ImprimerIndiceDeStructure(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim mheight As Single
            Dim chaine As String
            Dim chainemm As Single
            Dim sng As Single
            Dim DonneesCalcul As DonneesCalcul = RenvoieDonneesModele(noPage, True)
            Dim aRectangle As Rectangle
            Dim PL As Single


            PL = RationEnCours.CriteresViewModel.criteresProduction.PL
            ' At PL 25 the factor is 1, so the marker tip sits at 33.5 Ech, which matches a fill
            ' for value 1 (1.25 + 32.25). At PL 35 the factor is 1.08.
            Dim coeffAug As Single = 1 + 0.008 * (PL - 25)


            canvas.SetFontAndSize(bf_helv_bold, 12 * myBouton.Ech)
            ' The font size in points is converted to millimetres, so each text baseline sits one
            ' font height below the given top edge.
            mheight = iTextSharp.text.Utilities.PointsToMillimeters(12 * myBouton.Ech)
            chaine = "0"
            AddTextAligned(0, chaine, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + mheight), 0)
            chaine = TraitementChaines.Traduire("INDICE DE STRUCTURE", False, False, "")
            chainemm = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(chaine, True))
            ' Centres the title across the 65 Ech span between the "0" and "2" labels.
            AddTextAligned(0, chaine, ConvertX(myBouton.Xpos + (65 * myBouton.Ech - chainemm) / 2), ConvertY(myBouton.Ypos + mheight), 0)
            chaine = "2"
            AddTextAligned(0, chaine, ConvertX(myBouton.Xpos + 64 * myBouton.Ech), ConvertY(myBouton.Ypos + mheight), 0)

            aRectangle = New Rectangle(ConvertX(myBouton.Xpos + 1 * myBouton.Ech), ConvertY(myBouton.Ypos + 5 * myBouton.Ech), ConvertX(myBouton.Xpos + 66 * myBouton.Ech), ConvertY(myBouton.Ypos + 10 * myBouton.Ech))

            aRectangle.BackgroundColor = New iTextSharp.text.BaseColor(255, 255, 255)
            aRectangle.BorderWidth = myBouton.Ech
            aRectangle.BorderColor = iTextSharp.text.BaseColor.BLACK
            ' 15 sets all four sides of the border.
            aRectangle.Border = 15
            doc.Add(aRectangle)

            'find nutriment 12
            sng = 0
            ' SingleOrDefault throws if two entries share code 12, which skips the rest of the
            ' drawing. If no entry matches, the value stays 0 and the fill is empty.
            Dim nut As NutrimentCalcul = (From nutriment As NutrimentCalcul In DonneesCalcul.ListeNutrimentsEtapeEnCours Where nutriment.Code_nutriment = 12 Select nutriment).SingleOrDefault
            If Not IsNothing(nut) Then sng = nut.Valeur
            ' The cap at 2 keeps the fill at most 1.25 + 64.5 = 65.75 Ech, inside the 66 Ech
            ' border.
            sng = Math.Min(sng, 2)
            ' The fill is inset 0.25 Ech within the border, at 32.25 Ech per unit of value.
            aRectangle = New Rectangle(ConvertX(CSng(myBouton.Xpos + 1.25 * myBouton.Ech)), ConvertY(CSng(myBouton.Ypos + 5.25 * myBouton.Ech)), ConvertX(CSng(myBouton.Xpos + 1.25 * myBouton.Ech + 32.25 * myBouton.Ech * sng)), ConvertY(CSng(myBouton.Ypos + 9.75 * myBouton.Ech)))


            aRectangle.BackgroundColor = New iTextSharp.text.BaseColor(166, 216, 255)
            doc.Add(aRectangle)

            canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
            mheight = iTextSharp.text.Utilities.PointsToMillimeters(10 * myBouton.Ech)
            chaine = FunctionsApplication.Arrondi(sng)
            ' The value is printed 1 Ech to the right of the fill's end.
            AddTextAligned(0, chaine, ConvertX(CSng(myBouton.Xpos + 2.25 * myBouton.Ech + 32.25 * myBouton.Ech * sng)), ConvertY(CSng(myBouton.Ypos + 5 * myBouton.Ech + mheight)), 0)


            ' The triangle's tip touches the bar's lower edge, and its base lies 2 Ech below.
            canvas.MoveTo(ConvertX(CSng(myBouton.Xpos + 1 * myBouton.Ech + coeffAug * 32.5 * myBouton.Ech)), ConvertY(CSng(myBouton.Ypos + 10 * myBouton.Ech)))
            canvas.SetLineWidth(CSng(0.5 * myBouton.Ech))
            canvas.LineTo(ConvertX(CSng(myBouton.Xpos + 1 * myBouton.Ech + coeffAug * 34.5 * myBouton.Ech)), ConvertY(CSng(myBouton.Ypos + 12 * myBouton.Ech)))
            canvas.LineTo(ConvertX(CSng(myBouton.Xpos + 1 * myBouton.Ech + coeffAug * 30.5 * myBouton.Ech)), ConvertY(CSng(myBouton.Ypos + 12 * myBouton.Ech)))
            canvas.ClosePath()
            canvas.Stroke()

            canvas.SetFontAndSize(bf_helv, 7 * myBouton.Ech)
            mheight = iTextSharp.text.Utilities.PointsToMillimeters(7 * myBouton.Ech)
            chaine = "(" & TraitementChaines.Traduire("Recommandation", False, False, "") & ")"
            AddTextAligned(0, chaine, ConvertX(CSng(myBouton.Xpos + 1 * myBouton.Ech + coeffAug * 34.5 * myBouton.Ech)), ConvertY(CSng(myBouton.Ypos + 12 * myBouton.Ech + mheight)), 0)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the gauge may be left partly drawn.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

End Module
