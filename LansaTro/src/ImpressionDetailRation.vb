' Draws one landscape A4 page with a picture file across the top, its top strip trimmed off, and
' an optional background image along the bottom. SetFileName must supply the picture path before
' ImprimerFichierPDF runs. Any failure while loading or placing the images is logged and ends the
' drawing for that page.
Imports iTextSharp.text.pdf

Public Class ImpressionDetailRation
    Inherits IImpression
    Private _fileName As String = ""

    Sub SetFileName(name As String)
        _fileName = name
    End Sub

    Overrides Function GetImpressionName() As String

        Return "fileDetailRation"
    End Function

    ''' <summary>
    ''' Turning A4 gives a landscape page, which the placement below uses as its width and height.
    ''' </summary>
    Overrides Function GetPageRotation() As iTextSharp.text.Rectangle
        Return iTextSharp.text.PageSize.A4.Rotate()
    End Function

    Overrides Function ImprimerFichierPDF() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        doc.NewPage()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            ' Police par défaut de la feuille
            canvas.SetFontAndSize(BaseFont.CreateFont(), 7.5F)

            Dim imageImpression As iTextSharp.text.Image
            Dim imageImpressionURL As Uri

            Dim imageRecette = iTextSharp.text.Image.GetInstance(_fileName)
            Dim imageBase As PdfTemplate
            Dim width As Double = imageRecette.ScaledWidth()
            Dim height As Double = imageRecette.ScaledHeight()
            Dim heightTemplate = height - 69 - 30
            ' The template is 99 units shorter than the picture, and the picture is drawn at full
            ' height from its origin, so the picture's top 99 units fall outside it and are cut
            ' off. Example: an 800 by 600 picture gives an 800 by 501 template.
            imageBase = canvas.CreateTemplate(CSng(width), CSng(heightTemplate))
            imageBase.AddImage(imageRecette, CSng(width), 0, 0, CSng(height), 0, 0)
            Dim imageTemplate = iTextSharp.text.Image.GetInstance(imageBase)
            ' The height limit is proportional to the page width, so the picture is fitted to the
            ' full page width, centred, with its top 20 units below the page top.
            imageTemplate.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * imageTemplate.Height / imageRecette.Width)
            imageTemplate.SetAbsolutePosition((doc.PageSize.Width - imageTemplate.ScaledWidth) / 2, doc.PageSize.Height - imageTemplate.ScaledHeight - 20)
            doc.Add(imageTemplate)

            'Image de fond
            imageImpressionURL = GetURL()
            ' The background is drawn only when GetURL returns a URL, fitted to the page width and
            ' placed on the bottom edge.
            If Not IsNothing(imageImpressionURL) Then
                imageImpression = iTextSharp.text.Image.GetInstance(imageImpressionURL)
                imageImpression.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * imageImpression.Height / imageImpression.Width)
                imageImpression.SetAbsolutePosition((doc.PageSize.Width - imageImpression.ScaledWidth) / 2, 0)
                doc.Add(imageImpression)
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Function

End Class
