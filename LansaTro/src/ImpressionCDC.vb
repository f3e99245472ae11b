' Fills a PDF product-sheet template with a product's data and writes the result to a numbered
' temporary file. Imprimer drives the sequence. InitialiserImpression opens the output FileStream
' in fichier. ImprimerFichierPDF checks the product and loads its EvremexCDC through ChargerCDC.
' ImprimerProduit then fills the template's form fields, flattens them and draws extra content on
' page one. The product, the loaded CDC and the nutrient list are kept in fields so the helpers
' can read them between steps. Whether the CDC has chosen products decides which template is read
' and whether a rounded box listing them is drawn.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Collections.Generic
Imports System
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Resources
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Data
Imports System.Data.Linq
Imports Microsoft.VisualBasic
Imports LansaTro.Produits.Model
Imports LansaTro.Evremex.Model

Public Class ImpressionCDC
    Inherits IImpression
    Implements LansaTro.Evremex.Model.IImpression
    ''' <summary>
    ''' Template file names, read from REP_EXECUTABLE/Doc/ by RenvoieNomSource; the choice between
    ''' the two depends on EstVersionContientCommentaire.
    ''' </summary>
    Private nomFichierSansCommentaire As String = "Trame produit - version sans commentaire.pdf"
    Private nomFichierAvecCommentaire As String = "Trame produit - version avec commentaire.pdf"


    ''' <summary>
    ''' Set by Init or SetProduit and must be non-null before ImprimerFichierPDF, which returns
    ''' False otherwise.
    ''' </summary>
    Private _produitEnCours As ProduitMetier
    ''' <summary>
    ''' Loaded by ChargerCDC; RenvoieNomSource, EstVersionContientCommentaire and ImprimerProduit
    ''' all dereference it, so ChargerCDC must succeed before any of them runs.
    ''' </summary>
    Private _cdcACalculer As EvremexCDC
    ''' <summary>
    ''' Filled at the start of ImprimerProduit and read by SetValeurNutriment while the form fields
    ''' are filled.
    ''' </summary>
    Private _listeNutriments As List(Of NutrimentProduit)
    Private nomFichierPDFLocal As String
    Private nomFichierPDFTmp As String
    Private fichierTemp As System.IO.FileStream

    ''' <summary>
    ''' Converts the plain Produit into a ProduitMetier through ProduitService, unlike
    ''' SetProduit(ProduitMetier), which stores its argument as given.
    ''' </summary>
    Public Overloads Sub Init(produitEnCours As Produit)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Me._produitEnCours = ProduitService.ChargerProduitMetierDepuisProduit(produitEnCours)
    End Sub

    Public Overrides Function GetImpressionName() As String
        ' Passed by Imprimer to GetNewFileName when no output name is supplied.
        Return "fileProduit"
    End Function

    Public Overrides Sub InitialiserImpression()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim ok As Boolean = False
        Dim compteur As Integer = 0
        Me.nomFichierPDFLocal = REP_TEMP & Me._produitEnCours.GetNom() & ".pdf"
        ' Tries file.pdf, then file1.pdf, file2.pdf and so on until a FileStream opens. Only an
        ' existing file that cannot be overwritten moves on to the next name; any other failure,
        ' such as a missing folder, is raised to the caller.
        While Not ok
            Try
                If compteur = 0 Then
                    Me.fichier = New System.IO.FileStream(REP_TEMP + "file.pdf", System.IO.FileMode.Create)
                    Me.nomFichierPDFLocal = REP_TEMP + "file.pdf"
                Else
                    Me.fichier = New System.IO.FileStream(REP_TEMP & "file" & compteur & ".pdf", System.IO.FileMode.Create)
                    Me.nomFichierPDFLocal = REP_TEMP & "file" & compteur & ".pdf"
                End If
                ok = True
            Catch ex As Exception
                ' The file-existence test separates a locked or in-use file, which leads to the
                ' next numbered name, from an error that would repeat on every name.
                If Not File.Exists(If(compteur = 0, REP_TEMP & "file.pdf", REP_TEMP & "file" & compteur & ".pdf")) Then Throw
                ok = False
                compteur += 1
            End Try
        End While
        ' The output name becomes the temporary file actually opened, replacing any name Imprimer
        ' stored before calling this method.
        Me.nomFichierPDF = Me.nomFichierPDFLocal


        ' The wait cursor stays until ImprimerFichierPDF or Imprimer puts the arrow back.
        Mouse.OverrideCursor = Cursors.Wait
        Return
    End Sub

    Public Overrides Function ImprimerFichierPDF() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' With no product loaded, nothing is written and the caller shows its failure message.
        If IsNothing(Me._produitEnCours) Then
            Return False
        End If

        If Not Me.ChargerCDC Then
            Return False
        End If

        ' Any exception while stamping is logged and turned into a False result, so Imprimer
        ' reports failure instead of propagating it.
        Try
            Me.ImprimerProduit()

            Mouse.OverrideCursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Mouse.OverrideCursor = Cursors.Arrow
            Return False
        End Try
    End Function

    Private Function ChargerCDC() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim modele As New CDCEleveurModel()

        ' A product with no CDC row gives Nothing here, which is handled below by a message and a
        ' False result.
        Me._cdcACalculer = modele.ChargerFromBase(Me._produitEnCours.CodeProduit)

        'FIX-MANTIS 0001092: Nouvelle impression ne fonctionne pas pour produit non calculé
        If IsNothing(Me._cdcACalculer) Then
            MsgBox(Traduire("Impossible de charger le produit"))
            Return False
        End If

        Return True
    End Function

    Private Function RenvoieNomSource() As String
        ' A CDC with at least one chosen product selects the "avec commentaire" template, which
        ' has room for the box drawn in ImprimerProduit.
        Dim nomFichier As String = If(EstVersionContientCommentaire(), Me.nomFichierAvecCommentaire, Me.nomFichierSansCommentaire)
        Return REP_EXECUTABLE & "/Doc/" & nomFichier
    End Function

    Private Function EstVersionContientCommentaire() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' A missing list and an empty list are treated alike, so both give the template without
        ' comments and no product box.
        If Not IsNothing(Me._cdcACalculer.ListeProduitChoisiLocal) AndAlso Me._cdcACalculer.ListeProduitChoisiLocal.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub ImprimerProduit()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' Loaded before the field loop, because the Case Else branch reads this list through
        ' SetValeurNutriment.
        _listeNutriments = NutrimentProduitRepository.GetListeElementsProduit(Me._produitEnCours.CodeProduit.CodeElement, Me._produitEnCours.CodeProduit.CodeUser, Me._produitEnCours.CodeProduit.CodeRegion)

        Dim nomFichierSource As String = RenvoieNomSource()
        ' The template is opened read-only into a FileStream. The stamper writes to Me.fichier, so
        ' InitialiserImpression must have opened that stream first.
        Using fs As New FileStream(nomFichierSource, FileMode.Open)

            ' Crée un objet PdfReader permettant
            ' de lire le contenu du document d'origine
            Dim reader_contentAcroForm As New PdfReader(fs)

            'stamper will copy reader to the fichier stream and flatten when documentPDF is closed
            Dim stamper_bnf As New PdfStamper(reader_contentAcroForm, Me.fichier)

            ' Calcul du cout du produit
            Dim fields = stamper_bnf.AcroFields
            'Remplissage des champs
            Dim Keys As ICollection(Of String) = fields.Fields.Keys
            ' The tariff is scaled by 1000. When the price is already per dry matter it is used
            ' directly, for example 0.5 gives 500. Otherwise it is first scaled by the product's
            ' MS percentage, for example 0.5 with MS 88 gives 0.5 × 88 / 100 × 1000 = 440, printed
            ' as "440" by the "#0.##" format.
            Dim prix As Single = 0
            If Me._produitEnCours.ProprietesRation.Prix.PrixExprimeEnMS Then
                prix = Me._produitEnCours.ProprietesRation.Prix.GetPrix() * 1000
            Else
                Dim ms As Single = NutrimentProduitRepository.RenvoieMSProduit(Me._produitEnCours.CodeProduit.CodeElement, Me._produitEnCours.CodeProduit.CodeUser, Me._produitEnCours.CodeProduit.CodeRegion)
                prix = Me._produitEnCours.ProprietesRation.Prix.GetPrix * ms / 100 * 1000
            End If

            ' Each field of the template is visited once. Known names get product or CDC text.
            ' Every other name goes to SetValeurNutriment, which leaves the template text when the
            ' name is not a nutrient field.
            For Each key As String In Keys
                Select Case key
                    Case "Eleveur"
                        fields.SetField(key, Me._produitEnCours.TechniciensProprietes.Eleveur.Nom)
                    Case "Produit"
                        fields.SetField(key, Me._produitEnCours.GetNom())
                    Case "Presentation"
                        fields.SetField(key, Me._cdcACalculer.Nom_evremex_presentation_regional)
                    Case "Volume"
                        fields.SetField(key, Me._cdcACalculer.Nom_evremex_tonnage_regional)
                    Case "Conditionnement"
                        fields.SetField(key, Me._cdcACalculer.Nom_evremex_conditionnement_regional)
                    Case "Posologie"
                        fields.SetField(key, Me._produitEnCours.MineralProprietes.GetPosologie().ToString())
                    Case "Tarif"
                        fields.SetField(key, Format(prix, "#0.##"))
                    Case "Composition"
                        fields.SetField(key, "Garanties nutritionnelles")
                    Case "Produits"
                        fields.SetField(key, "Les + du produit")
                    Case Else
                        Me.SetValeurNutriment(fields, key)
                End Select
                ' Every visited field is marked for partial flattening, so when the stamper closes
                ' all of them become fixed page content instead of editable fields.
                stamper_bnf.FormFlattening = True
                stamper_bnf.PartialFormFlattening(key)
            Next


            'FIX-MANTIS 0001207: impossible de charger le classeur pour le DOC Cricket
            'Below we need to load a global variable not just one
            'To change it is a huge task so we reload the Global variable here
            Me.doc = New Document(GetPageRotation())
            Me.doc.Open()

            If Me.EstVersionContientCommentaire() Then
                ' Récupère le layer supérieur (permettant de dessiner au dessus du document)
                Dim over_contentCDC As PdfContentByte = stamper_bnf.GetOverContent(1)

                ' Box size depends on the number of chosen products: 19 units per line plus 20
                ' when a calculation code exists, so the production image fits at the bottom, or
                ' plus 3 otherwise. For two products that is 58 or 41 before ConvertX.
                Dim nbChoix As Integer = Me._cdcACalculer.ListeProduitChoisiLocal.Count
                Dim x_Rectangle As Single = Me.ConvertX(73)
                Dim y_Rectangle As Single
                If Not IsNothing(Me._cdcACalculer.Code_calcul) Then
                    y_Rectangle = Me.ConvertX(nbChoix * 19 + 20)
                Else
                    y_Rectangle = Me.ConvertX(nbChoix * 19 + 3)
                End If
                Dim y1_Rectangle As Single = Me.ConvertY(68.7)
                Dim x1_Rectangle As Single = Me.ConvertX(127)
                Dim WidthProductionImage As Single = Me.ConvertX(20)
                Dim HeightProductionImage As Single
                Dim margin As Single = Me.ConvertX(6)
                'We make the square for produits

                Dim ct As ColumnText = New ColumnText(over_contentCDC)

                ' Two columns in a 0.5 to 9.5 ratio give the bullet about 5 % of the width and the
                ' text the rest.
                Dim pdfTable As PdfPTable = New PdfPTable(2)
                pdfTable.SetWidths(New Single() {0.5F, 9.5F})
                Dim cell As PdfPCell
                For Each ProduitCdc As EvremexCDCProduit In Me._cdcACalculer.ListeProduitChoisiLocal
                    'We first print the bullet
                    cell = New PdfPCell(New Phrase("•", New Font(Font.HELVETICA, 10)))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER
                    cell.Border = iTextSharp.text.Rectangle.NO_BORDER
                    pdfTable.AddCell(cell)
                    ' In VB a Nothing Commentaire also equals "", so both cases fall back to
                    ' generated text with the label cut to its first 17 characters.
                    If ProduitCdc.Commentaire = "" Then
                        cell = New PdfPCell(New Phrase("Contient du " & Left(ProduitCdc.Libelle, 17) & " à raison de " & ProduitCdc.Quantite & " g/animal/jour", New Font(Font.HELVETICA, 10)))
                    Else
                        cell = New PdfPCell(New Phrase(ProduitCdc.Commentaire, New Font(Font.HELVETICA, 10)))
                    End If
                    'We print the produit

                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.Border = iTextSharp.text.Rectangle.NO_BORDER
                    pdfTable.AddCell(cell)
                Next

                ' Arguments are left, top, right, bottom: the box runs from y1_Rectangle down by
                ' y_Rectangle. It is drawn before the table so the text lands on top of the white
                ' fill.
                Me.DrawRoundRectangle(x1_Rectangle, y1_Rectangle, x1_Rectangle + x_Rectangle, y1_Rectangle - y_Rectangle, 6, System.Windows.Media.Color.FromRgb(255, 255, 255), System.Windows.Media.Color.FromRgb(182, 219, 143), over_contentCDC)
                ct.AddElement(pdfTable)
                ' ColumnText orders the corners itself. The column starts one margin below the
                ' box's top edge and reaches its bottom edge, and it extends one margin past each
                ' side.
                Dim rectMargin As New iTextSharp.text.Rectangle(x1_Rectangle - margin, y1_Rectangle - margin, x1_Rectangle + x_Rectangle + margin, y1_Rectangle - y_Rectangle)
                ct.SetSimpleColumn(rectMargin.Left, rectMargin.Bottom, rectMargin.Right, rectMargin.Top)
                ct.Go()


                'At this point we calculate the height of the picture
                If Not IsNothing(Me._cdcACalculer.Code_calcul) Then
                    Dim calculTrouve As Calcul = CalculRepository.GetElementByCode(Me._cdcACalculer.Code_calcul, -1, -1)
                    If Not IsNothing(calculTrouve) Then
                        Dim myImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(ProductionPermiseIcownicView.RenvoieImageByCodeProduction(calculTrouve.Code_production))
                        ' Height is derived from the fixed width and the image's own aspect ratio.
                        ' The image is centred horizontally in the box with its lower edge on the
                        ' box's bottom edge.
                        HeightProductionImage = WidthProductionImage * myImage.Height / myImage.Width
                        myImage.ScaleToFit(WidthProductionImage, HeightProductionImage)
                        myImage.SetAbsolutePosition(x1_Rectangle + (x_Rectangle - WidthProductionImage) / 2, y1_Rectangle - y_Rectangle)
                        over_contentCDC.AddImage(myImage)
                    End If
                End If
            End If

            ' Same page-one overlay as above. The coordinates below are absolute PDF points and
            ' are not passed through ConvertX or ConvertY.
            Dim over_content As PdfContentByte = stamper_bnf.GetOverContent(1)

            'Le vrai commentaire

            Dim ct2 As New ColumnText(over_content)

            ' Each SetSimpleColumn and SetText pair replaces the previous column and text, and Go
            ' writes it, so the same ColumnText serves all four blocks.
            ct2.SetSimpleColumn(120, 290, 500, 50)
            ct2.SetText(New Phrase(Me._produitEnCours.GetConseilIncorporation(), New Font(Font.HELVETICA, 10)))
            ct2.Go()

            'ajout de la date
            ct2.SetSimpleColumn(33, 85, 500, 50)
            ct2.SetText(New Phrase(Traduire("Date de calcul du minéral : ") & Format(Me._produitEnCours.DatesProduit.DateCreation, "dd/MM/yyyy"), New Font(Font.HELVETICA, 9)))
            ct2.Go()

            'ajout de la date
            ct2.SetSimpleColumn(285, 85, 500, 50)
            ct2.SetText(New Phrase(Traduire("Date de calcul du prix : ") & Format(Me._produitEnCours.DatesProduit.DateModification, "dd/MM/yyyy"), New Font(Font.HELVETICA, 9)))
            ct2.Go()

            ct2.SetSimpleColumn(33, 70, 550, 20)
            ct2.SetText(New Phrase(Traduire("Le " & Format(Date.Now, "dd/MM/yyyy")) & Traduire(" à ") & Format(Date.Now, "HH:mm") & Traduire(". Document non contractuel. Pour plus d'informations veuillez vous rapprocher de votre fournisseur."), New Font(Font.HELVETICA, 9)))

            ct2.Go()


            ' Closing the stamper writes the filled and flattened PDF into Me.fichier. It must run
            ' before the reader is closed.
            stamper_bnf.Close()
            reader_contentAcroForm.Close()

        End Using
    End Sub

    ''' <summary>
    ''' For a row index i, the bullet and the label from ImprimerLigneProduit share the y value
    ''' ConvertY(78 + i × 5). The label starts at 136 against the bullet's 133.
    ''' </summary>
    Private Sub ImprimerBullet(over As PdfContentByte, i As Integer)
        over.SetColorFill(BaseColor.BLACK)
        Dim x As Single = Me.ConvertX(133)
        Dim y As Single = Me.ConvertY(78 + i * 5)
        over.SaveState()
        ColumnText.ShowTextAligned(over, iTextSharp.text.Element.ALIGN_LEFT, New Phrase("•", New Font(Font.HELVETICA, 8)), x, y, 0)
        over.RestoreState()
    End Sub

    Private Sub ImprimerLigneProduit(over As PdfContentByte, libelleProduit As String, i As Integer)
        over.SetColorFill(BaseColor.BLACK)
        Dim x As Single = Me.ConvertX(136)
        Dim y As Single = Me.ConvertY(78 + i * 5)
        over.SaveState()
        ColumnText.ShowTextAligned(over, iTextSharp.text.Element.ALIGN_LEFT, New Phrase(libelleProduit, New Font(Font.HELVETICA, 8)), x, y, 0)
        over.RestoreState()
    End Sub

    ''' <summary>
    ''' ech scales both the line width (0.5 × ech) and the corner radius. The radius is capped at a
    ''' quarter of the height, so with ech 6 and a 40-unit box it is min(10, 18) = 10.
    ''' </summary>
    Private Sub DrawRoundRectangle(x1 As Single, y1 As Single, x2 As Single, y2 As Single, ech As Single, fill As Color, stroke As Color, over As PdfContentByte)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            over.SetRGBColorFill(fill.R, fill.G, fill.B)
            over.SetRGBColorStroke(stroke.R, stroke.G, stroke.B)
            'We set the width of the line
            over.SetLineWidth(0.5 * ech)

            ' RoundRectangle takes the lower-left corner plus width and height, so x1 and y2 are
            ' the left and bottom edges.
            over.RoundRectangle(x1, y2, x2 - x1, y1 - y2, Math.Min((y1 - y2) / 4, 3 * ech))

            over.FillStroke()
            ' Fill and stroke are reset to black so later text on the same PdfContentByte is not
            ' drawn in the box's colours.
            over.SetRGBColorFill(0, 0, 0)
            over.SetRGBColorStroke(0, 0, 0)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Private Sub CopyFile(nomFichierPDF As String, fichier As FileStream)
        Dim nomFichierSource As String = RenvoieNomSource()
        Using documentCopie As New Document()
            Using copy As PdfSmartCopy = New PdfSmartCopy(documentCopie, fichier)
                documentCopie.Open()
                Dim sourceReader As PdfReader = New PdfReader(nomFichierSource)

                'Add the pages of BM to the fichier
                For i As Integer = 0 To sourceReader.NumberOfPages - 1
                    Dim page As PdfImportedPage = copy.GetImportedPage(sourceReader, i + 1)
                    copy.AddPage(page)
                    Dim cb As PdfContentByte = copy.DirectContent
                    cb.Rectangle(100, 100, 100, 100)
                    cb.SetColorStroke(BaseColor.RED)
                    cb.SetColorFill(BaseColor.RED)
                    cb.FillStroke()
                    Dim bf As BaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
                    cb.SetColorFill(BaseColor.DarkGray)
                    cb.SetFontAndSize(bf, 8)
                    cb.BeginText()
                    Dim text As String = "Some text here"
                    cb.ShowTextAligned(1, text, 520, 640, 0)
                    cb.EndText()
                Next


                Dim myUri As System.Uri = New System.Uri(REP_APPLI & "/Images/Icownic/swap.png", UriKind.Absolute)
                If Not IsNothing(myUri) Then
                    Dim myImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(myUri)
                    myImage.ScaleToFit(documentCopie.PageSize.Width, documentCopie.PageSize.Width * myImage.Height / myImage.Width)
                    myImage.SetAbsolutePosition((documentCopie.PageSize.Width - myImage.ScaledWidth) / 2, 0)
                    documentCopie.Add(myImage)
                End If
            End Using
        End Using
    End Sub

    Public Overloads Sub SetProduit(produitEnCours As LansaTro.Evremex.Model.MineralEvremex, Optional prix As Single? = Nothing, Optional dateCalculPrix As Date? = Nothing) Implements LansaTro.Evremex.Model.IImpression.SetProduit
    End Sub

    Public Sub SetEvremexRecette(evremexRecette As LansaTro.Evremex.Model.MineralEvremex, Optional prix As Single? = Nothing, Optional dateCalculPrix As Date? = Nothing) Implements LansaTro.Evremex.Model.IImpression.SetEvremexRecette
    End Sub

    Public Overloads Sub SetProduit(produit As ProduitMetier) Implements LansaTro.Evremex.Model.IImpression.SetProduit
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' The product is stored without conversion, so it must already be a loaded ProduitMetier.
        Me._produitEnCours = produit
    End Sub

    Public Overrides Sub Imprimer(Optional nomFichierImpression As String = "", Optional afficherFichier As Boolean = True) Implements LansaTro.Evremex.Model.IImpression.Imprimer
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' With no name given, a new name is generated from GetImpressionName.
        ' InitialiserImpression then replaces it with the temporary file it opens.
        If nomFichierImpression = "" Then        'We recover the name of the file
            Me.nomFichierPDF = Me.GetNewFileName(Me.GetImpressionName())
        Else
            Me.nomFichierPDF = nomFichierImpression
        End If
        Me.InitialiserImpression()

        Try
            ' A False result shows a message and returns before the document is closed or
            ' displayed.
            If Not Me.ImprimerFichierPDF Then
                Mouse.OverrideCursor = Cursors.Arrow
                MsgBox(Traduire("Ce document n'a pas pu être imprimé"))

                Return
            End If
        Catch ex As Exception
            Mouse.OverrideCursor = Cursors.Arrow
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
        ' Close errors are ignored, so a failure here does not stop the cursor reset or the
        ' display of the file.
        Try
            doc.Close()
            Me.fichier.Close()
        Catch ex As Exception

        End Try
        Mouse.OverrideCursor = Cursors.Arrow
        If afficherFichier = True Then
            Me.ShowFilePdf()
        End If
    End Sub

    Public Overrides Function GetNomFichier() As String Implements LansaTro.Evremex.Model.IImpression.GetNomFichier
        Return Me.nomFichierPDF
    End Function

    ''' <summary>
    ''' Fills a nutrient field of the template with the product's value, using the same field names
    ''' and nutrient codes as the mineral sheet. Other names, or a nutrient without a value, leave
    ''' the template text.
    ''' </summary>
    Private Sub SetValeurNutriment(form As AcroFields, fieldKey As String)
        ' The table is rebuilt on every call. Two field names ("ValeurVITB1" and "ValeurVITAMINE
        ' B1") map to the same code, so either spelling in the template receives that value.
        Dim codes As New Dictionary(Of String, Integer) From {
            {"ValeurCALCIUM", 33}, {"ValeurPHOSPHORE", 31}, {"ValeurMAGNESIUM", 57}, {"ValeurSOUFRE", 44},
            {"ValeurCUIVRE", 51}, {"ValeurCUIVREORG", 121}, {"ValeurZINC", 52}, {"ValeurZINCORG", 122},
            {"ValeurMANGANESE", 56}, {"ValeurMANGANESEORG", 124}, {"ValeurIODE", 54}, {"ValeurCOBALT", 55},
            {"ValeurSELENIUM", 53}, {"ValeurSELENIUMORG", 123}, {"ValeurVITA", 97}, {"ValeurVITD3", 101},
            {"ValeurVITE", 102}, {"ValeurVITB1", 103}, {"ValeurVITAMINE B1", 103}, {"ValeurCHLORE", 43},
            {"ValeurSODIUM", 41}, {"ValeurBACA", 34}}
        ' An unknown field name, or a nutrient list not yet loaded, leaves the field untouched.
        If Not codes.ContainsKey(fieldKey) OrElse IsNothing(_listeNutriments) Then Return
        Dim nutriment As NutrimentProduit = _listeNutriments.FirstOrDefault(Function(n) n.Code_nutriment = codes(fieldKey))
        ' Only the first nutrient with the matching code is used. The "##0.##" format keeps up to
        ' two decimals, so 0.5 prints as "0.5" and 1234 as "1234".
        If Not IsNothing(nutriment) AndAlso Not IsNothing(nutriment.Valeur) Then form.SetField(fieldKey, Format(nutriment.Valeur, "##0.##"))
    End Sub
End Class
