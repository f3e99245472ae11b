' Draws one button's caption block onto the PDF page from characteristics 3 and 4, which are
' stored for the base technician and region on the given page. Nothing is drawn when no row exists
' or both values are blank. Otherwise the block gets a thin black bar, a bold-italic title chosen
' by the button code, and the characteristic text wrapped at about 50 characters per line. All
' positions scale with the button's Ech factor and pass through ConvertX and ConvertY. Errors are
' logged and swallowed, so a failure can leave a partly drawn block.
Imports System.Linq
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Reflection

Partial Module Impression

    Private Sub ImprimerBlabla(myBouton As ModeleBouton, noPage As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            ' Ordering by code puts characteristic 3 before 4, and the branching below relies on
            ' that to pick the first and second line.
            Dim LstCaracteristiqueBase = (From car In db.CaracteristiqueModeleBouton
                                          Where car.Code_modele = myBouton.Code_modele And car.Code_bouton = myBouton.Code_bouton And
                                          car.Code_user = CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And
                                          New Integer() {3, 4}.Contains(car.Code_caracteristique) And car.No_page = noPage
                                          Select car).
                  OrderBy(Function(car) car.Code_caracteristique).ToList

            Dim CarLine1 As String
            Dim CarLine2 As String = ""
            If Not IsNothing(LstCaracteristiqueBase) AndAlso LstCaracteristiqueBase.Count > 0 Then

                If LstCaracteristiqueBase.Count = 1 Then
                    CarLine1 = LstCaracteristiqueBase(0).Valeur
                Else
                    ' A blank first value promotes the second one to line one, so the text never
                    ' starts with an empty line, and CarLine2 stays empty.
                    If LstCaracteristiqueBase(0).Valeur = "" Then
                        CarLine1 = LstCaracteristiqueBase(1).Valeur
                    Else
                        CarLine1 = LstCaracteristiqueBase(0).Valeur
                        CarLine2 = LstCaracteristiqueBase(1).Valeur
                    End If

                End If
                If CarLine1 = "" And CarLine2 = "" Then
                    Exit Sub
                End If

            Else
                Exit Sub
            End If

            ' The bar is 75*Ech wide and 0.35*Ech tall. With Ech at 1 it spans Ypos+5.5 to
            ' Ypos+5.85.
            Dim rectBlanc As New Rectangle(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + 5.5 * myBouton.Ech), _
               ConvertX(myBouton.Xpos + 75 * myBouton.Ech), ConvertY(myBouton.Ypos + 5.85 * myBouton.Ech))

            rectBlanc.BackgroundColor = BaseColor.BLACK
            doc.Add(rectBlanc)
            'texte du bouton
            canvas.SetFontAndSize(bf_helv_bold_italic, 14 * myBouton.Ech)
            ' The font size in points is turned into millimetres so it can be added to Ypos as the
            ' title's vertical offset.
            Dim hauteurLigne As Single = Utilities.PointsToMillimeters(14 * myBouton.Ech)

            Dim strTitre As String
            If myBouton.Code_bouton = 3 Then
                strTitre = Traduire("PRIMIPARES")
            Else
                strTitre = Traduire("ETAT D'ENGRAISSEMENT")
            End If

            AddTextAligned(0, strTitre, _
                           ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + hauteurLigne), _
                           0)

            canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
            Dim hauteurLigne2 As Single = Utilities.PointsToMillimeters(9 * myBouton.Ech)

            Dim noLigne2 As Integer = 0
            For Each chaineAAfficher As String In New String() {CarLine1, CarLine2}

                Dim chaineARetourner As String = ""

                Dim i As Integer = 1, chaineAAfficher2 As String

                While i <= Len(chaineAAfficher)

                    chaineAAfficher2 = ""
                    ' Collects the next word up to a space. The increment after this loop skips
                    ' the space itself.
                    While i <= Len(chaineAAfficher) And Mid(chaineAAfficher, i, 1) <> " "
                        chaineAAfficher2 &= Mid(chaineAAfficher, i, 1)
                        i += 1
                    End While

                    i += 1
                    ' chaineARetourner carries a trailing space. With 46 characters accumulated, a
                    ' 5-letter word gives 51, so the line is flushed and a new one starts with
                    ' that word.
                    If Not Len(chaineARetourner & chaineAAfficher2) > 50 Then
                        chaineARetourner &= chaineAAfficher2 & " "

                    Else
                        ' Each wrapped line sits 4*Ech further than the previous one. With Ech at
                        ' 1, the third line (noLigne2 = 2) is at Ypos+7+hauteurLigne2+8.
                        AddTextAligned(0, chaineARetourner, ConvertX(myBouton.Xpos + 10 * myBouton.Ech), ConvertY(myBouton.Ypos + 7 * myBouton.Ech + hauteurLigne2 + noLigne2 * 4 * myBouton.Ech), 0)
                        noLigne2 += 1
                        chaineARetourner = chaineAAfficher2 & " "
                    End If
                End While

                AddTextAligned(0, chaineARetourner, _
           ConvertX(myBouton.Xpos + 10 * myBouton.Ech), ConvertY(myBouton.Ypos + 7 * myBouton.Ech + hauteurLigne2 + noLigne2 * 4 * myBouton.Ech), _
           0)

                ' The counter advances after each of the two strings, even an empty CarLine2.
                noLigne2 += 1
            Next

        Catch ex As Exception
            ' The error is only logged, and anything already added to the document stays there.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

End Module
