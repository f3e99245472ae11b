' Builds one landscape A4 PDF page. The page may carry a logo at the bottom, then a date and time
' stamp and a translated disclaimer line, then the image file named through SetFileName, fitted to
' the page width near the top. SetFileName has to be called before ImprimerFichierPDF, because the
' image is loaded from that path. Any exception is logged and not rethrown.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Class ImpressionEtape45
    Inherits IImpression
    ''' <summary>
    ''' Image path read by ImprimerFichierPDF; it stays empty until SetFileName sets it.
    ''' </summary>
    Dim _fileName As String = ""
    Public Sub New()
    End Sub
    Public Sub SetFileName(name As String)
        Me._fileName = name
    End Sub
    Public Overrides Function GetImpressionName() As String
        Return "fileEtape"
    End Function
    Public Overrides Function GetPageRotation() As Rectangle
        ' Rotate swaps A4's width and height, so the page is landscape.
        Return PageSize.A4.Rotate()
    End Function
    Public Overrides Function ImprimerFichierPDF() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        doc.NewPage()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            'Logo
            Dim imageLogo As Uri
            Dim myImage As iTextSharp.text.Image
            ' The logo is drawn only when this flag is false and GetURL returns a URI.
            If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                imageLogo = GetURL()
                If Not IsNothing(imageLogo) Then
                    myImage = Image.GetInstance(imageLogo)
                    ' Fits the logo to the page width and keeps its aspect ratio: a 400x100 logo
                    ' on an 842-wide page scales to 842x210.5, centred at the bottom edge (y = 0).
                    myImage.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * myImage.Height / myImage.Width)
                    myImage.SetAbsolutePosition((doc.PageSize.Width - myImage.ScaledWidth) / 2, 0)
                    doc.Add(myImage)
                End If
            End If
            'Date
            canvas.SetFontAndSize(BaseFont.CreateFont(), 7.5)
            ' The French stamp reads "le date à time"; other languages put spaces between date and
            ' time.
            If LANGUE_ABBR = "FR" Then
                AddTextAligned(0, "le " + Format(Now, "dd/MM/yyyy") + " à " + Format(Now, "HH:mm"), ConvertX(5), ConvertX(6.7), 0)
            Else
                AddTextAligned(0, Format(Now, "dd/MM/yyyy") + "   " + Format(Now, "HH:mm"), ConvertX(5), ConvertX(6.7), 0)
            End If

            'Nom de l'outil
            If LOGO_SOCIETE = "CYNOBEX" Then
                AddTextAligned(0, NOM_APPLI + " : " + Traduire("Prédiction de production indicative - Document non contractuel"), ConvertX(40), ConvertX(6.7), 0)
            Else
                AddTextAligned(0, Traduire("Prédiction de production indicative - Document non contractuel"), ConvertX(40), ConvertX(6.7), 0)
            End If

            '#####Image
            Dim y As Single = 24
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                y = 0
            End If
            Dim rawImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(_fileName)
            Dim imgWidth As Double = rawImage.ScaledWidth
            Dim imgHeigth As Double = rawImage.ScaledHeight
            Dim template As PdfTemplate = canvas.CreateTemplate(imgWidth, imgHeigth)
            ' Draws the raw image at its native size into a template of the same size.
            template.AddImage(rawImage, imgWidth, 0, 0, imgHeigth, 0, 0)
            Dim myImage2 As iTextSharp.text.Image
            myImage2 = iTextSharp.text.Image.GetInstance(template)
            ' Leaves 10 points of width, 5 on each side once centred, and keeps the aspect ratio
            ' for the height limit.
            myImage2.ScaleToFit(doc.PageSize.Width - 10, (doc.PageSize.Width - 10) * myImage2.Height / rawImage.Width)
            myImage2.SetAbsolutePosition((doc.PageSize.Width - myImage2.ScaledWidth) / 2, doc.PageSize.Height - myImage2.ScaledHeight + y)
            doc.Add(myImage2)


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Function

End Class
