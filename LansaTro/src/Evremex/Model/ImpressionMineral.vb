' Stamps an AcroForm template with one mineral recipe and draws extra content on its first page,
' writing the result into the inherited output stream. One of the setters stores the recipe, with
' an optional saved price and price date, in private fields. Imprimer then chooses the output
' name, initialises the base print state and calls ImprimerFichierPDF, which runs ImprimerProduit.
' ImprimerProduit picks the template with or without comment from whether the recipe has mixes,
' fills and flattens every form field, then draws the nutrient table, the mix images and the
' footer texts. Further helpers draw text and images through the inherited canvas and doc at
' ConvertX/ConvertY positions.
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.IO
Imports LansaTro.Evremex.Repository
Imports LansaTro.Evremex.Controller
Imports Newtonsoft

Namespace Evremex.Model

    ''' <summary>
    ''' Fills the mineral PDF template for one recipe. A recipe must be set through
    ''' SetEvremexRecette, SetProduit or SetProduitRegional before Imprimer. The result goes to
    ''' the inherited fichier stream under nomFichierPDF.
    ''' </summary>
    Public Class ImpressionMineral
        Inherits LansaTro.IImpression
        Implements IImpression


        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Only SetProduitRegional sets this to True. When True, ImprimerProduit shows the formula
        ''' name instead of the recipe name in the Produit field and sizes the font for it. No shown
        ''' code sets it back to False.
        ''' </summary>
        Private _impressionDepuisProduitRegional As Boolean = False
        ''' <summary>
        ''' Nullable so that "no saved price" stays distinct from a price of zero. ImprimerProduit
        ''' falls back to _evremexRecette.Prix when it is Nothing, and ImprimerBandeauPrix fills it
        ''' from RenvoiePrix and keeps that value for later prints.
        ''' </summary>
        Private _prixSauvegarde As Nullable(Of Single)
        ''' <summary>
        ''' Resolved at print time in this order: the value given to a setter, then the recipe's
        ''' DateCalculPrix, then its DateCreation. ImprimerProduit writes the fallback back into
        ''' this field, so a second print of the same instance reuses it.
        ''' </summary>
        Private _dateCalculPrix As Nullable(Of DateTime)

        ''' <summary>
        ''' Template names only; RenvoieNomSource resolves them under REP_EXECUTABLE/Doc. The
        ''' comment version is chosen whenever the recipe has at least one mix.
        ''' </summary>
        Private nomFichierSansCommentaire As String = "Trame minéral - version sans commentaire.pdf"
        Private nomFichierAvecCommentaire As String = "Trame minéral - version avec commentaire.pdf"

        Dim nomFichierPDFLocal As String
        Dim nomFichierPDFTmp As String
        Dim fichierTemp As System.IO.FileStream
        Private _evremexRecette As MineralEvremex

        ''' <summary>
        ''' Heading fill colour for ImprimerCompositionEvremex; the RGB channels are passed one by
        ''' one to canvas.SetRGBColorFill.
        ''' </summary>
        Private _evremexCouleurDark As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(245, 171, 56)
        Private _evremexCouleurLight As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(251, 212, 84)


        ''' <summary>
        ''' Key passed to GetNewFileName when Imprimer receives an empty file name.
        ''' </summary>
        Public Overrides Function GetImpressionName() As String
            Return "fileMineral"
        End Function

        Public Overrides Function GetNomFichier() As String Implements IImpression.GetNomFichier
            Return nomFichierPDF
        End Function

        ''' <summary>
        ''' Order matters here: nomFichierPDF is set first, then InitialiserImpression runs before
        ''' any stamping, because ImprimerProduit writes into the inherited fichier and measures
        ''' text with canvas and bf_helv. An exception from ImprimerFichierPDF is logged and the
        ''' method carries on to close and show the file; only an explicit False return shows the
        ''' message box and exits early.
        ''' </summary>
        Public Overrides Sub Imprimer(Optional nomFichierImpression As String = "", Optional afficherFichier As Boolean = True) Implements IImpression.Imprimer

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' An empty argument produces a generated name keyed by GetImpressionName; any other
            ' value is used as the output name unchanged.
            If nomFichierImpression = "" Then
                nomFichierPDF = GetNewFileName(GetImpressionName())
            Else
                nomFichierPDF = nomFichierImpression
            End If

            InitialiserImpression()

            Try
                Dim retour = ImprimerFichierPDF()
                ' A False result closes doc and fichier, then exits here before the file is
                ' shown.
                If retour = False Then
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                    FunctionsApplication.MsgBox(GestionTraduction.Traduire("Ce document n'a pas pu être imprimé"))
                    FermerDocumentEtFichier()
                    Exit Sub
                End If
            Catch ex As Exception
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

            ' Any exception from closing doc or fichier is ignored, so the cursor is still reset
            ' and the file can still be shown.
            Try
                doc.Close()
                fichier.Close()
            Catch ex As Exception

            End Try

            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            ' Callers pass False to build the file without opening it, for example when producing
            ' several documents in a row.
            If afficherFichier = True Then
                ShowFilePdf()
            End If
        End Sub

        ''' <summary>
        ''' Returns False without touching the output when no recipe has been set. Any exception
        ''' from ImprimerProduit is logged and also turned into False, which Imprimer reports with a
        ''' message box. The cursor is reset to the arrow on both paths.
        ''' </summary>
        Public Overrides Function ImprimerFichierPDF() As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If IsNothing(_evremexRecette) Then
                Return False
            End If

            Try
                ImprimerProduit()
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            End Try
            Return False
        End Function

        ''' <summary>
        ''' A Nothing price or date leaves the previous value in place instead of clearing it. A
        ''' second call on the same instance without them therefore keeps the first call's values.
        ''' The price is stored as given, with no scaling.
        ''' </summary>
        Public Sub SetEvremexRecette(evremexRecette As MineralEvremex,
                                        Optional prix As Nullable(Of Single) = Nothing,
                                        Optional dateCalculPrix As Nullable(Of DateTime) = Nothing) Implements IImpression.SetEvremexRecette

            Me._evremexRecette = evremexRecette
            If Not IsNothing(prix) Then
                Me._prixSauvegarde = prix
            End If
            If Not IsNothing(dateCalculPrix) Then
                Me._dateCalculPrix = dateCalculPrix
            End If

        End Sub

        ''' <summary>
        ''' When no date is given, the price date falls back immediately to
        ''' produitEnCours.DateCreation. So after this setter _dateCalculPrix is always set, unlike
        ''' after SetEvremexRecette.
        ''' </summary>
        Friend Sub SetProduit(produitEnCours As MineralEvremex,
                              Optional prix As Nullable(Of Single) = Nothing,
                              Optional dateCalculPrix As Nullable(Of DateTime) = Nothing) Implements IImpression.SetProduit
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Me._evremexRecette = produitEnCours
            If Not IsNothing(prix) Then
                ' Unlike SetEvremexRecette, this setter multiplies the price by 1000: 0.42 is
                ' stored as 420. Callers must pass the unit each setter expects.
                Me._prixSauvegarde = prix * 1000
            End If
            If Not IsNothing(dateCalculPrix) Then
                Me._dateCalculPrix = dateCalculPrix
            Else
                Me._dateCalculPrix = produitEnCours.DateCreation
            End If

        End Sub

        ''' <summary>
        ''' Builds a controller on the shared repository and loads the recipe from the regional
        ''' product's base and formula codes. It then overwrites the formula's CodeProduit with the
        ''' regional product code, so the CodeProduitValeur field shows that code. The lookup must
        ''' return a recipe, because its Combinaison.Formule is dereferenced at once. The price and
        ''' date fields are left untouched.
        ''' </summary>
        Friend Sub SetProduitRegional(produitEnCours As ProduitRegional)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim repository As IEvremexRepository
            repository = EvremexService.RenvoieRepository()
            Dim mineralController As New MineralController(MineralController.CreerMineralEvremex(repository),
                                                           repository)

            Me._evremexRecette = mineralController.GetEvremexByFormule(produitEnCours.Code_evremex_base,
                                                                             produitEnCours.Code_evremex_formule)
            Me._evremexRecette.Combinaison.Formule.CodeProduit = produitEnCours.Code_produit_empliement
            Me._impressionDepuisProduitRegional = True

        End Sub


        ''' <summary>
        ''' Both template files are expected in a Doc folder next to the executable; only the choice
        ''' between them depends on the recipe.
        ''' </summary>
        Private Function RenvoieNomSource() As String
            Dim NomFichier As String
            If EstVersionContientCommentaire() Then
                NomFichier = nomFichierAvecCommentaire
            Else
                NomFichier = nomFichierSansCommentaire
            End If
            Return REP_EXECUTABLE + "/Doc/" + NomFichier
        End Function

        ''' <summary>
        ''' True only when Mixes exists and holds at least one entry. The result decides both the
        ''' template file and the left offsets of the nutrient frame and table, so the drawn layout
        ''' stays matched to the chosen template.
        ''' </summary>
        Private Function EstVersionContientCommentaire() As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If IsNothing(_evremexRecette.Combinaison.Mixes) = False Then
                If _evremexRecette.Combinaison.Mixes.Count > 0 Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Opens the template, stamps it into fichier, and only after the field loop creates and
        ''' opens doc. It then draws the over-content on page 1 and finally closes stamper and
        ''' reader inside the Using, so the template stream is released last.
        ''' </summary>
        Private Sub ImprimerProduit()

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim NomFichier As String = RenvoieNomSource()

            Using srcStream As FileStream = New FileStream(NomFichier, FileMode.Open)
                Dim reader As New PdfReader(srcStream)
                Dim stamper As PdfStamper = New PdfStamper(reader, fichier)

                Dim form As AcroFields = stamper.AcroFields
                Dim fieldKeys As ICollection(Of String) = form.Fields.Keys
                Dim prixEnEuros As Single = 0.0

                ' A saved price wins over the recipe's own Prix. No unit conversion happens here,
                ' so the printed Tarif is whatever unit the setter stored.
                If IsNothing(_prixSauvegarde) Then
                    prixEnEuros = _evremexRecette.Prix
                Else
                    prixEnEuros = _prixSauvegarde
                End If

                ' Shrinks the font in 0.1 pt steps from 12 pt until the displayed name, measured
                ' with kerning, is narrower than 62 mm. Width grows linearly with size, so a name
                ' 70 mm wide at 12 pt stops at about 10.6 pt, since 70 × 10.6 / 12 ≈ 61.8. An
                ' empty name measures 0 and keeps 12 pt.
                Dim maxLargeur As Single = 62
                Dim taillePolice As Single = 12
                canvas.SetFontAndSize(bf_helv, taillePolice)
                Dim nomAffiche As String = If(_impressionDepuisProduitRegional, _evremexRecette.Combinaison.Formule.Nom, _evremexRecette.Nom)
                While iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(nomAffiche, True)) >= maxLargeur
                    taillePolice -= 0.1
                    canvas.SetFontAndSize(bf_helv, taillePolice)
                End While


                ' Set before the field loop so that the Produit appearance is generated at the
                ' fitted size when SetField is called on it.
                stamper.AcroFields.SetFieldProperty("Produit", "textsize", taillePolice, Nothing)

                ' Every field of the template is visited once. Keys without a named case go to
                ' SetValeurNutriment, which leaves the field blank when the key is not mapped or
                ' the recipe has no value for it.
                For Each key As String In fieldKeys
                    Select Case key
                        Case "Eleveur"
                            form.SetField(key, _evremexRecette.Eleveur.Nom_exploitation)
                        Case "Produit"
                            If _impressionDepuisProduitRegional Then
                                form.SetField(key, _evremexRecette.Combinaison.Formule.Nom)
                            Else
                                form.SetField(key, _evremexRecette.Nom)
                            End If

                        Case "Presentation"
                            form.SetField(key, _evremexRecette.Combinaison.Formule.Presentation.Nom)

                        Case "Volume"
                            form.SetField(key, _evremexRecette.Volume.Nom)

                        Case "Conditionnement"
                            form.SetField(key, _evremexRecette.Combinaison.Conditionnement.Nom)
                        Case "Posologie"
                            ' A Nothing ModeEmploi leaves the template's own content of the
                            ' Posologie field as it is.
                            If IsNothing(_evremexRecette.Combinaison.Formule.ModeEmploi) = False Then
                                form.SetField(key, _evremexRecette.Combinaison.Formule.ModeEmploi)
                            End If

                        Case "Tarif"
                            ' "#0.##" keeps at most two decimals and drops trailing zeros: 420
                            ' prints "420", 12.5 prints "12.5", 0.426 prints "0.43". The decimal
                            ' separator follows the current culture.
                            form.SetField(key, Format(prixEnEuros, "#0.##"))
                        Case "Composition"
                            form.SetField(key, GestionTraduction.Traduire("Garanties nutritionnelles"))

                        Case "Produits"
                            form.SetField(key, GestionTraduction.Traduire("Les + du produit"))

                        Case "CodeProduitNom"
                            form.SetField(key, GestionTraduction.Traduire("Code produit :"))

                        ' Both Nothing and an empty code show the translated "A renseigner"
                        ' placeholder instead of a blank field.
                        Case "CodeProduitValeur"
                            If Not IsNothing(_evremexRecette.Combinaison.Formule.CodeProduit) AndAlso
                               _evremexRecette.Combinaison.Formule.CodeProduit <> "" Then
                                form.SetField(key, _evremexRecette.Combinaison.Formule.CodeProduit)
                            Else
                                form.SetField(key, GestionTraduction.Traduire("A renseigner"))
                            End If
                        Case Else
                            '-- Traitement des nutriments
                            SetValeurNutriment(form, key)
                    End Select
                    ' Each visited key is marked for partial flattening while flattening is
                    ' enabled. On stamper.Close every field becomes static page content and can no
                    ' longer be edited.
                    stamper.FormFlattening = True
                    stamper.PartialFormFlattening(key)
                Next

                doc = New Document(GetPageRotation())

                doc.Open()

                ' Drawn on the stamper's over-content, so the frame and table sit above the
                ' template's flattened fields.
                ImprimerNutriments(stamper, EstVersionContientCommentaire())

                ' Mix images are stacked downward from y1, with 7 units added after each one;
                ' DrawImage returns 0 for a missing image, so only the gap is added. With four or
                ' more mixes the height cap is 355/n − 7 + 7/n, which keeps the full stack at 362
                ' units. For n = 5 the cap is 65.4 and 5 × (65.4 + 7) = 362. With three mixes each
                ' is capped at 110, giving 351.
                If EstVersionContientCommentaire() Then
                    Dim over As PdfContentByte = stamper.GetOverContent(1)
                    Dim nbImages As Integer = _evremexRecette.Combinaison.Mixes.Count

                    Dim yPos As Single
                    Dim xImage As Single = ConvertX(73.0)
                    Dim y1 As Single = ConvertY(68.7)
                    Dim x1 As Single = ConvertX(127)

                    Dim maxX2 As Single = ConvertX(20)
                    Dim maxY2 As Single = ConvertX(6)

                    Dim maxHeigth As Single = ConvertY(150)
                    Dim colText As New iTextSharp.text.pdf.ColumnText(over)

                    yPos = 0
                    Dim height As Single = 110
                    If _evremexRecette.Combinaison.Mixes.Count >= 4 Then
                        ' The cap is compared with heights in ConvertX units inside DrawImage, so
                        ' it uses the same scale as xImage.
                        height = 355.0 / _evremexRecette.Combinaison.Mixes.Count - 7.0 + 7.0 / _evremexRecette.Combinaison.Mixes.Count
                    End If
                    For Each mixEnCours As Mix In _evremexRecette.Combinaison.Mixes
                        yPos += 7 + DrawImage(x1, y1 - yPos, x1 + xImage, mixEnCours.NomImage, height, over)
                    Next

                    Dim rect As New Rectangle(x1 - maxY2, y1 - maxY2, x1 + xImage + maxY2, y1 - yPos)
                    colText.SetSimpleColumn(rect.Left, rect.Bottom, rect.Right, rect.Top)
                    colText.Go()


                End If

                ' The coordinates below are raw PDF points, not ConvertX/ConvertY values, so these
                ' texts do not follow the millimetre layout used elsewhere. One ColumnText is
                ' reused, and each SetSimpleColumn/SetText pair replaces the previous column and
                ' content.
                Dim overL As PdfContentByte = stamper.GetOverContent(1)

                Dim colText2 As New iTextSharp.text.pdf.ColumnText(overL)
                colText2.SetSimpleColumn(120, 290, 500, 50)
                colText2.SetText(New Phrase(_evremexRecette.Commentaire, New Font(Font.COURIER, 10)))
                colText2.Go()

                colText2.SetSimpleColumn(33, 85, 500, 50)
                colText2.SetText(New Phrase(GestionTraduction.Traduire("Date de calcul du minéral : ") +
                                            Format(_evremexRecette.DateCreation, "dd/MM/yyyy"),
                                                New Font(Font.COURIER, 9)))
                colText2.Go()
                ' The fallback is stored into _dateCalculPrix, so a later print of the same
                ' instance skips this lookup.
                If IsNothing(_dateCalculPrix) Then
                    _dateCalculPrix = _evremexRecette.DateCalculPrix
                    If IsNothing(_dateCalculPrix) Then
                        _dateCalculPrix = _evremexRecette.DateCreation
                    End If
                End If

                colText2.SetSimpleColumn(285, 85, 500, 50)
                colText2.SetText(New Phrase(GestionTraduction.Traduire("Date de calcul du prix : ") +
                                            Format(_dateCalculPrix, "dd/MM/yyyy"),
                                                New Font(Font.COURIER, 9)))
                colText2.Go()

                ' The timestamp uses Date.Now at print time, not any recipe date, so two prints of
                ' the same recipe differ here.
                colText2.SetSimpleColumn(33, 70, 550, 20)
                colText2.SetText(New Phrase(GestionTraduction.Traduire("Le ") +
                                            Format(Date.Now, "dd/MM/yyyy") +
                                            GestionTraduction.Traduire(" à ") +
                                            Format(Date.Now, "HH:mm") +
                                            GestionTraduction.Traduire(". Document non contractuel. Pour plus d'informations veuillez vous rapprocher de votre fournisseur."),
                                               New Font(Font.COURIER, 9)))

                colText2.Go()


                ' Closing the stamper writes the stamped and flattened PDF into fichier. It must
                ' come after all over-content drawing, because nothing can be added to the stamper
                ' after Close.
                stamper.Close()


                reader.Close()
            End Using


        End Sub


        ''' <summary>
        ''' Draws a light grey rounded frame sized to the number of nutrients that have a value,
        ''' then fills it with the table. The comment version moves the frame 39.9 mm to the left,
        ''' from 50.82 to 10.92 mm. ImprimerTableNutriments moves the table by the same amount, so
        ''' the table keeps its 6.51 mm inset from the frame's left edge.
        ''' </summary>
        Private Sub ImprimerNutriments(staper As PdfStamper, EstVersionContientCommentaire As Boolean)

            Dim x As Single = 50.82
            Dim y As Single = 68
            If EstVersionContientCommentaire Then
                x = 10.92
            End If

            Dim valeurNutriment As List(Of Nutriment) = (From source In _evremexRecette.Combinaison.ListeNutriments
                                                         Where source.Valeur IsNot Nothing
                                                         Select source).ToList

            ' A recipe with no valued nutrients gets neither a frame nor a table.
            If IsNothing(valeurNutriment) OrElse valeurNutriment.Count = 0 Then Exit Sub

            Dim larg As Single = 111.08
            ' 7 mm per row including the header, plus 7.44 mm of padding: 10 nutrients give 11 × 7
            ' + 7.44 = 84.44 mm.
            Dim haut As Single = (valeurNutriment.Count + 1) * 7 + 7.44

            '-- Encadrement
            Dim over As PdfContentByte = staper.GetOverContent(1)
            Dim couleurFondMineral As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(240, 240, 240)

            DrawRoundRectangle(ConvertX(x), ConvertY(y), ConvertX(x + larg), ConvertY(y + haut), 1, couleurFondMineral, couleurFondMineral, over)

            '-- Mineraux 
            ImprimerTableNutriments(over, EstVersionContientCommentaire, valeurNutriment)

        End Sub

        ''' <summary>
        ''' Three columns in relative widths 50/25/25 over a total of 98.06 mm, with a header row
        ''' followed by one row per valued nutrient, sorted by OrdreAffichage. WriteSelectedRows(0,
        ''' -1) writes every row with the table's top-left corner at (x, y). Values are printed with
        ''' ToString, unlike the "##0.##" format used for form fields.
        ''' </summary>
        Private Sub ImprimerTableNutriments(over As PdfContentByte, EstVersionContientCommentaire As Boolean, valeurNutriment As List(Of Nutriment))

            Dim x As Single = 57.33
            Dim y As Single = 71.72
            Dim haut As Single = (valeurNutriment.Count + 1) * 8 + 20
            If EstVersionContientCommentaire Then
                x = 17.43
            End If


            Dim table As PdfPTable = New PdfPTable(3)
            table.TotalWidth = ConvertX(98.06)

            Dim widths() As Single = {50, 25, 25}
            table.SetWidths(widths)
            table.DefaultCell.FixedHeight = ConvertX(28)

            ' Size and colour are set on the inherited font objects themselves, so any later user
            ' of helveticaBoldItalic or helvetica inherits these settings.
            helveticaBoldItalic.Size = 9
            helveticaBoldItalic.SetColor(116, 179, 89)
            Dim minimumHauteur As Single = ConvertX(7)

            table.AddCell(New PdfPCell(New Phrase(GestionTraduction.Traduire("Nutriment"), helveticaBoldItalic)) With {.MinimumHeight = minimumHauteur})
            table.AddCell(New PdfPCell(New Phrase(GestionTraduction.Traduire("Valeur"), helveticaBoldItalic)) With {.MinimumHeight = minimumHauteur})
            table.AddCell(New PdfPCell(New Phrase(GestionTraduction.Traduire("Unité"), helveticaBoldItalic)) With {.MinimumHeight = minimumHauteur})

            helvetica.Size = 9
            helvetica.SetColor(0, 0, 0)

            ' Sorting builds a new list, so the caller's list and the recipe's ListeNutriments
            ' keep their order.
            valeurNutriment = (From ord In valeurNutriment
                               Order By ord.OrdreAffichage).ToList

            For Each nut As Nutriment In valeurNutriment
                table.AddCell(New PdfPCell(New Phrase(nut.Nom, helvetica)) With {.MinimumHeight = minimumHauteur})
                table.AddCell(New PdfPCell(New Phrase(nut.Valeur.ToString, helvetica)) With {.MinimumHeight = minimumHauteur})
                table.AddCell(New PdfPCell(New Phrase(nut.NomUnite, helvetica)) With {.MinimumHeight = minimumHauteur})
            Next

            table.WriteSelectedRows(0, -1, ConvertX(x), ConvertY(y), over)

        End Sub

        ''' <summary>
        ''' Row i is placed at 78 + 5i mm. The bullet is at x 133 mm and ImprimerLigneProduit puts
        ''' the text at 136 mm, so a bullet and its line must be called with the same i to line up.
        ''' </summary>
        Private Sub ImprimerBullet(over As PdfContentByte, i As Integer)
            over.SetColorFill(iTextSharp.text.BaseColor.BLACK)
            over.SaveState()
            ColumnText.ShowTextAligned(over, alignment:=0,
                                       phrase:=New Phrase(
                                       "•",
                                       New Font(Font.COURIER, 8)),
                                       x:=ConvertX(133),
                                       y:=ConvertY(78 + i * 5), rotation:=0)
            over.RestoreState()
        End Sub

        Private Sub ImprimerLigneProduit(over As PdfContentByte, produit As String, i As Integer)
            over.SetColorFill(iTextSharp.text.BaseColor.BLACK)
            over.SaveState()
            ColumnText.ShowTextAligned(over, alignment:=0,
                                       phrase:=New Phrase(
                                       produit,
                                       New Font(Font.COURIER, 8)),
                                       x:=ConvertX(136),
                                       y:=ConvertY(78 + i * 5), rotation:=0)
            over.RestoreState()
        End Sub

        ''' <summary>
        ''' Expects (x1, y1) as the top-left corner and y2 below it, since width is x2 − x1 and
        ''' height is y1 − y2. The corner radius is the smaller of a quarter of the height and 10 ×
        ''' ech: a 20-unit-tall box with ech 1 gets radius 5. Fill and stroke are reset to black
        ''' afterwards so later drawing is not tinted. Errors are logged, not thrown.
        ''' </summary>
        Private Sub DrawRoundRectangle(x1 As Single, y1 As Single, x2 As Single, y2 As Single,
                            ech As Single, fill As System.Windows.Media.Color, stroke As System.Windows.Media.Color, over As PdfContentByte)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                over.SetRGBColorFill(fill.R, fill.G, fill.B)
                over.SetRGBColorStroke(stroke.R, stroke.G, stroke.B)
                over.SetLineWidth(0.5 * ech)
                over.RoundRectangle(x1, y2, x2 - x1, y1 - y2, Math.Min((y1 - y2) / 4, 10.0 * ech))
                over.FillStroke()
                over.SetRGBColorFill(0, 0, 0)
                over.SetRGBColorStroke(0, 0, 0)

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

        End Sub

        ''' <summary>
        ''' Fits the image to the width x2 − x1 while keeping its aspect ratio, and hangs it from y1
        ''' downward. If that height is over maxHeigth, it refits to maxHeigth with a proportionally
        ''' narrower width. A 400×300 image in a 200-unit width is 150 high; with a cap of 110 it
        ''' becomes about 146.7 × 110. The return value is the drawn height, or 0 when the file is
        ''' missing or loading fails.
        ''' </summary>
        Private Function DrawImage(x1 As Single, y1 As Single, x2 As Single, nomImage As String, maxHeigth As Single, over As PdfContentByte) As Single

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim hauteur As Single
            Dim img As iTextSharp.text.Image
            Try
                If File.Exists(nomImage) Then
                    Dim Uri As Uri = New Uri(nomImage, UriKind.Absolute)

                    img = iTextSharp.text.Image.GetInstance(Uri)
                    img.ScaleToFit(x2 - x1, (x2 - x1) * img.Height / img.Width)
                    hauteur = (x2 - x1) * img.Height / img.Width

                    If hauteur > maxHeigth Then
                        hauteur = maxHeigth
                        img.ScaleToFit(maxHeigth * img.Width / img.Height, maxHeigth)
                    End If

                    img.SetAbsolutePosition(x1, y1 - hauteur)
                    over.AddImage(img)
                    Return hauteur
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Maps template field names to nutrient codes and fills the field from the first nutrient
        ''' in ListeNutriments with that code. Two field names share the same code. Unknown keys
        ''' keep code 0 and nothing is written. "##0.##" prints 1234.567 as "1234.57" and 0.5 as
        ''' "0.5".
        ''' </summary>
        Private Sub SetValeurNutriment(form As iTextSharp.text.pdf.AcroFields, fieldKey As String)

            Dim codeNutriment As Integer = 0

            Select Case fieldKey
                Case "ValeurCALCIUM"
                    codeNutriment = 33
                Case "ValeurPHOSPHORE"
                    codeNutriment = 31
                Case "ValeurMAGNESIUM"
                    codeNutriment = 57
                Case "ValeurSOUFRE"
                    codeNutriment = 44
                Case "ValeurCUIVRE"
                    codeNutriment = 51
                Case "ValeurCUIVREORG"
                    codeNutriment = 121
                Case "ValeurZINC"
                    codeNutriment = 52
                Case "ValeurZINCORG"
                    codeNutriment = 122
                Case "ValeurMANGANESE"
                    codeNutriment = 56
                Case "ValeurMANGANESEORG"
                    codeNutriment = 124
                Case "ValeurIODE"
                    codeNutriment = 54
                Case "ValeurCOBALT"
                    codeNutriment = 55
                Case "ValeurSELENIUM"
                    codeNutriment = 53
                Case "ValeurSELENIUMORG"
                    codeNutriment = 123
                Case "ValeurVITA"
                    codeNutriment = 97
                Case "ValeurVITD3"
                    codeNutriment = 101
                Case "ValeurVITE"
                    codeNutriment = 102
                Case "ValeurVITB1", "ValeurVITAMINE B1"
                    codeNutriment = 103
                Case "ValeurCHLORE"
                    codeNutriment = 43
                Case "ValeurSODIUM"
                    codeNutriment = 41
                Case "ValeurBACA"
                    codeNutriment = 34

            End Select

            If codeNutriment <> 0 Then
                Dim nutrimentTrouve As Nutriment =
                    (From source In _evremexRecette.Combinaison.ListeNutriments
                     Where source.CodeNutriment = codeNutriment
                     Select source).FirstOrDefault
                If Not IsNothing(nutrimentTrouve) AndAlso Not IsNothing(nutrimentTrouve.Valeur) Then
                    form.SetField(fieldKey, Format(nutrimentTrouve.Valeur, "##0.##"))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies every template page into a new document through PdfSmartCopy, draws a filled
        ''' rectangle and centred text on the copy's direct content, then adds an image scaled to
        ''' the page width and centred at the bottom edge. Page numbers passed to GetImportedPage
        ''' are 1-based, hence page + 1.
        ''' </summary>
        Private Sub CopyFile(nomFichierPDF As String, fichier As System.IO.FileStream)

            Dim NomFichier As String = RenvoieNomSource()

            Using doc As New Document
                Using copy As New PdfSmartCopy(doc, fichier)
                    doc.Open()
                    Dim Reader As New PdfReader(NomFichier)

                    '--Ajout du Footer
                    For page As Integer = 0 To Reader.NumberOfPages - 1

                        '--Ajout du footer
                        Dim importPage As PdfImportedPage = copy.GetImportedPage(Reader, page + 1)
                        copy.AddPage(importPage)


                        Dim contenuPage As PdfContentByte
                        contenuPage = copy.DirectContent

                        contenuPage.Rectangle(100, 100, 100, 100)
                        contenuPage.SetColorStroke(BaseColor.RED)
                        contenuPage.SetColorFill(BaseColor.RED)
                        contenuPage.FillStroke()

                        contenuPage.SetColorFill(BaseColor.DarkGray)
                        contenuPage.SetFontAndSize(bf_helv, 8)
                        contenuPage.BeginText()

                        Dim text As String = "Some text here"

                        contenuPage.ShowTextAligned(PdfContentByte.ALIGN_CENTER, text, 520, 640, 0)
                        contenuPage.EndText()
                    Next


                    Dim Uri As Uri = New Uri(REP_APPLI + ("/Images/Icownic/swap.png"), UriKind.Absolute)
                    If Not IsNothing(Uri) Then
                        Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(Uri)
                        img.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * img.Height / img.Width)
                        img.SetAbsolutePosition((doc.PageSize.Width - img.ScaledWidth) / 2, 0)
                        doc.Add(img)
                    End If
                End Using

            End Using
        End Sub

        ''' <summary>
        ''' Writes the mix name in white 14 pt bold. h converts the font size to millimetres so that
        ''' y1 + h places the baseline one text height below y1. The fill is reset to black
        ''' afterwards.
        ''' </summary>
        Private Sub ImprimerNomEvremex()

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim str As String = _evremexRecette.Combinaison.RenvoieNomMix
            Dim X1 As Single = 66
            Dim y1 As Single = 59

            canvas.SetRGBColorFill(255, 255, 255)
            canvas.SetFontAndSize(bf_helv_bold, 14)
            Dim h As Single = iTextSharp.text.Utilities.PointsToMillimeters(14)
            AddTextAligned(0, str, ConvertX(X1), ConvertY(y1 + h), 0)
            canvas.SetRGBColorFill(0, 0, 0)
        End Sub


        ''' <summary>
        ''' Prints a COMPOSITION heading, then one row every 5 mm from y 77 mm for each nutrient
        ''' with a value: names at x 14 mm (held in deltaY2) and values at x 53 mm. The MODE
        ''' D'EMPLOI heading goes 8 mm below the last row: with four rows deltaY3 ends at 15, so the
        ''' heading sits at 100 mm and the dosage text at 107 mm. With no rows deltaY3 keeps its
        ''' initial 12.
        ''' </summary>
        Private Sub ImprimerCompositionEvremex()

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim str As String = GestionTraduction.Traduire("COMPOSITION :")
            Dim X1 As Single = 12
            Dim y1 As Single = 70

            Dim deltaY2 As Single = 14
            Dim deltaY3 As Single = 12

            '-- Ajusre la taille police
            canvas.SetRGBColorFill(_evremexCouleurDark.R, _evremexCouleurDark.G, _evremexCouleurDark.B)
            canvas.SetFontAndSize(bf_helv_bold, 10)
            Dim h As Single = iTextSharp.text.Utilities.PointsToMillimeters(10)

            AddTextAligned(0, str, ConvertX(X1), ConvertY(y1 + h), 0)

            canvas.SetRGBColorFill(0, 0, 0)
            canvas.SetFontAndSize(bf_helv, 8)
            h = iTextSharp.text.Utilities.PointsToMillimeters(8)

            Dim i As Integer = 0
            y1 = 77
            Dim x3 As Single = 53

            For Each nutrimentEnCours As Nutriment In _evremexRecette.Combinaison.ListeNutriments
                If IsNothing(nutrimentEnCours.Valeur) Then
                    Continue For
                End If
                deltaY3 = i * 5
                str = nutrimentEnCours.Nom
                AddTextAligned(0, str, ConvertX(deltaY2), ConvertY(y1 + deltaY3 + h), 0)

                Dim valeurTexte As String
                ' Values of 1000 or more use a grouped format, so 12345 prints as "12 345" before
                ' the unit. Smaller values keep up to three decimals.
                If Val(nutrimentEnCours.Valeur) < 1000 Then
                    valeurTexte = Format(nutrimentEnCours.Valeur, "##0.###") + " " + nutrimentEnCours.NomUnite
                Else
                    valeurTexte = Format(nutrimentEnCours.Valeur, "### ##0.###") + " " + nutrimentEnCours.NomUnite
                End If
                AddTextAligned(0, valeurTexte, ConvertX(x3), ConvertY(y1 + deltaY3 + h), 0)

                i += 1
            Next

            str = GestionTraduction.Traduire("MODE D'EMPLOI :")
            canvas.SetRGBColorFill(_evremexCouleurDark.R, _evremexCouleurDark.G, _evremexCouleurDark.B)
            canvas.SetFontAndSize(bf_helv_bold, 10)
            h = iTextSharp.text.Utilities.PointsToMillimeters(10)
            AddTextAligned(0, str, ConvertX(X1), ConvertY(y1 + 8 + deltaY3 + h), 0)

            canvas.SetRGBColorFill(0, 0, 0)
            canvas.SetFontAndSize(bf_helv, 8)
            h = iTextSharp.text.Utilities.PointsToMillimeters(8)
            ' The dosage line is printed only when a mode of use exists for this workshop, base
            ' and formula code and has a value.
            Dim codeAtelier As Integer = _evremexRecette.Combinaison.Atelier.Code
            Dim codeFormule As Integer = _evremexRecette.Combinaison.Formule.CodeFormule
            Dim modeEmploi As LansaTro.Evremex.DAO.EvremexModeEmploi = EvremexParametresRepository.GetModesEmploi(codeAtelier, _evremexRecette.Combinaison.Base.Code, codeFormule)
            If Not IsNothing(modeEmploi) AndAlso Not IsNothing(modeEmploi.Valeur) Then
                str = modeEmploi.Valeur & " g / " + _evremexRecette.Combinaison.Atelier.NomTraduction + " / jour"
                AddTextAligned(0, str, ConvertX(deltaY2), ConvertY(y1 + 15 + deltaY3 + h), 0)
            End If

        End Sub

        ''' <summary>
        ''' Every listed conditioning code returns the same image file. Any other code returns an
        ''' empty name, which makes the File.Exists check in ImprimerBandeauPrix fail, so no image
        ''' is drawn.
        ''' </summary>
        Private Function RenvoieNomImageConditionnement(codeConditionnement As Integer) As String
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim nomImage As String = ""
            Select Case codeConditionnement
                Case CodesEvremexConditionnement.Sac
                    nomImage = "big bag Cynobex 2.png"
                Case CodesEvremexConditionnement.BB1t
                    nomImage = "big bag Cynobex 2.png"
                Case CodesEvremexConditionnement.BB500
                    nomImage = "big bag Cynobex 2.png"
                Case CodesEvremexConditionnement.Box
                    nomImage = "big bag Cynobex 2.png"

            End Select
            Return nomImage

        End Function

        ''' <summary>
        ''' Every listed presentation code returns the same image; other codes give an empty name
        ''' and no image.
        ''' </summary>
        Private Function RenvoieNomImagePresentation(codePresentation As Integer) As String
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim nomImage As String = ""
            Select Case codePresentation
                Case CodesEvremexPresentation.Farine
                    nomImage = "semoulette.png"
                Case CodesEvremexPresentation.Granule
                    nomImage = "semoulette.png"
                Case CodesEvremexPresentation.Semoulette
                    nomImage = "semoulette.png"

            End Select
            Return nomImage

        End Function

        ''' <summary>
        ''' Draws four label-and-image slots at x 10, 60, 110 and 160 mm on the line y 218 mm: price
        ''' per tonne, presentation, conditioning and volume. The price falls back to RenvoiePrix
        ''' and is stored into _prixSauvegarde, so later prints reuse it. Each image is skipped
        ''' silently when its file is missing. hImage is passed to ScaleToFit as the fit width, and
        ''' the image height follows from the aspect ratio.
        ''' </summary>
        Private Sub ImprimerBandeauPrix()

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim x_texte As Single = 218
            canvas.SetFontAndSize(bf_helv, 10)
            Dim h As Single = iTextSharp.text.Utilities.PointsToMillimeters(10)
            Dim xImage As Single
            Dim gImage As Image
            Dim hImage As Single
            Dim str As String
            Dim nomImage As String
            Dim url As Uri
            Dim fileImage As String

            Dim xPos As Single = 10
            Dim y As Single = x_texte

            If IsNothing(_prixSauvegarde) Then
                _prixSauvegarde = _evremexRecette.RenvoiePrix
            End If
            ImprimerTesteBandeau(xPos, y, Format(_prixSauvegarde, "##0.##") + " " + Declarations.SYMBOLE_MONETAIRE + GestionTraduction.Traduire("/tonne"), False)

            str = "fotolia_122605934.jpg"
            hImage = 45
            fileImage = REP_APPLI + "/Images/Evremex/" + str

            If File.Exists(fileImage) Then
                url = New Uri(fileImage, UriKind.Absolute)
                gImage = iTextSharp.text.Image.GetInstance(url)
                gImage.ScaleToFit(hImage, hImage * gImage.Height / gImage.Width)
                xImage = ConvertX(xPos + 22)
                gImage.SetAbsolutePosition(xImage, ConvertY(y - 0.5) - (hImage * gImage.Height / gImage.Width))
                doc.Add(gImage)
            End If

            xPos = 60
            ImprimerTesteBandeau(xPos, y, _evremexRecette.Combinaison.Formule.Presentation.Nom, False)

            str = RenvoieNomImagePresentation(_evremexRecette.Combinaison.Formule.Presentation.Code)
            hImage = 50
            fileImage = REP_APPLI + "/Images/Evremex/" + str

            If File.Exists(fileImage) Then
                url = New Uri(fileImage, UriKind.Absolute)
                gImage = iTextSharp.text.Image.GetInstance(url)
                gImage.ScaleToFit(hImage, hImage * gImage.Height / gImage.Width)
                xImage = ConvertX(xPos + 22)
                gImage.SetAbsolutePosition(xImage, ConvertY(y) - (hImage * gImage.Height / gImage.Width))
                doc.Add(gImage)
            End If

            xPos = 110
            str = GestionTraduction.Traduire(_evremexRecette.Combinaison.Conditionnement.NomImpression)
            ImprimerTesteBandeau(xPos, y, str, False)

            str = RenvoieNomImageConditionnement(_evremexRecette.Combinaison.Conditionnement.Code)
            hImage = 26
            fileImage = REP_APPLI + "/Images/Evremex/" + str

            If File.Exists(fileImage) Then
                url = New Uri(fileImage, UriKind.Absolute)
                gImage = iTextSharp.text.Image.GetInstance(url)
                gImage.ScaleToFit(hImage, hImage * gImage.Height / gImage.Width)
                xImage = ConvertX(xPos + 27)
                gImage.SetAbsolutePosition(xImage, ConvertY(y + 0.5) - (hImage * gImage.Height / gImage.Width))
                doc.Add(gImage)
            End If

            xPos = 160
            str = Val(_evremexRecette.Volume.Valeur) & GestionTraduction.Traduire(" tonnes")
            ImprimerTesteBandeau(xPos, y, str, False)

            str = "Poids.png"
            hImage = 22
            fileImage = REP_APPLI + "/Images/Evremex/" + str

            If File.Exists(fileImage) Then
                url = New Uri(fileImage, UriKind.Absolute)
                gImage = iTextSharp.text.Image.GetInstance(url)
                gImage.ScaleToFit(hImage, hImage * gImage.Height / gImage.Width)
                xImage = ConvertX(xPos + 27)
                gImage.SetAbsolutePosition(xImage, ConvertY(y + 0.5) - (hImage * gImage.Height / gImage.Width))
                doc.Add(gImage)
            End If

        End Sub

        ''' <summary>
        ''' Splits the text on the two-character sequence backslash-n, not on a newline character.
        ''' Vertical offsets are 4 mm for one line, 1 and 7 mm for two, and 1 + 6i mm for more.
        ''' Centred lines are offset by half the free space in a 40 mm slot: a 30 mm line starts 5
        ''' mm in. Uncentred lines start 3 mm in.
        ''' </summary>
        Private Sub ImprimerTesteBandeau(xPos As Single, yPos As Single, texte As String, centre As Boolean)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim nbLigne As Integer = 1
            Dim h As Single = iTextSharp.text.Utilities.PointsToMillimeters(10)
            Dim lignes() As String = Split(texte, "\n")

            nbLigne = lignes.Length
            Dim i As Integer = 1
            Dim deltaY() As Single
            Select Case nbLigne
                Case 1
                    deltaY = {4}
                Case 2
                    deltaY = {1, 7}
                Case Else
                    ReDim deltaY(nbLigne - 1)
                    For i = 0 To nbLigne - 1
                        deltaY(i) = 1 + 6 * i
                    Next
            End Select

            For i = 0 To lignes.Count - 1
                Dim deltaX As Single
                If Not centre Then
                    deltaX = 3
                Else
                    Dim maxX As Single = 40
                    Dim larg As Single
                    larg = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(lignes(i), True))
                    deltaX = (maxX - larg) / 2
                End If

                AddTextAligned(0, lignes(i), ConvertX(xPos + deltaX), ConvertY(yPos + deltaY(i) + h), 0)
            Next
        End Sub

        ''' <summary>
        ''' Prints nothing when the recipe has no Eleveur. Otherwise the left column starts at y 245
        ''' mm with 6 mm per row, and nbLigne advances after each printed row. An address wider than
        ''' 60 mm is first tried without the city, with the city on the next row aligned under the
        ''' value. If it is still too wide, it breaks after Adresse1 instead.
        ''' </summary>
        Private Sub ImprimerBandeauEleveur()

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim y_texte As Single = 245
            Dim xLimiteSaut As Single = 60
            Dim deltaY2 As Single = 6
            Dim nbLigne As Integer = 1
            Dim h As Single
            Dim str As String

            canvas.SetFontAndSize(bf_helv, 9)
            h = iTextSharp.text.Utilities.PointsToMillimeters(9)
            Dim x_texte As Single = 12
            If Not IsNothing(_evremexRecette.Eleveur) Then
                With _evremexRecette.Eleveur
                    str = GestionTraduction.Traduire("Raison sociale : ") + .Nom_exploitation
                    Dim larg As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(str, True))
                    AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                    nbLigne += 1

                    str = GestionTraduction.Traduire("Adresse : ") + .Adresse1 + " " + .Code_postal + " " + .Ville
                    Dim largTotal As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(str, True))

                    If largTotal > xLimiteSaut Then
                        str = GestionTraduction.Traduire("Adresse : ") + .Adresse1 + " " + .Code_postal
                        Dim largPartielle As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(str, True))
                        Dim [lib] As String = GestionTraduction.Traduire("Adresse : ")
                        If largPartielle < xLimiteSaut Then
                            AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                            nbLigne += 1
                            str = .Ville
                            AddTextAligned(0, str, ConvertX(x_texte + iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth([lib], True))), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                        Else
                            str = GestionTraduction.Traduire("Adresse : ") + .Adresse1
                            AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                            nbLigne += 1
                            str = .Code_postal + " " + .Ville
                            AddTextAligned(0, str, ConvertX(x_texte + iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth([lib], True))), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                        End If

                    Else
                        AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                    End If
                    nbLigne += 1
                    '-- Mail
                    str = GestionTraduction.Traduire("Adresse mail : ") + .email
                    Dim larg1 As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(str, True))
                    AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                    nbLigne += 1

                End With

                str = GestionTraduction.Traduire("Nombre d'animaux : ") & _evremexRecette.NbAnimaux & " " & _evremexRecette.Combinaison.Atelier.NomTraduction
                Dim larg2 As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(str, True))
                AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)
                nbLigne += 1

                If Not IsNothing(_dateCalculPrix) Then
                    str = GestionTraduction.Traduire("Date de calcul du prix : ") + Format(_dateCalculPrix, "dd/MM/yyyy")
                Else
                    str = GestionTraduction.Traduire("Date de calcul du prix : ") + Format(Date.Now, "dd/MM/yyyy")
                End If
                Dim larg0 As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(str, True))

                AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + (nbLigne - 1) * deltaY2 + h), 0)

                ' The right column at x 112 mm gives the daily total in kilograms: grams per
                ' animal × number of animals / 1000. 150 g for 40 animals prints 6. Without a mode
                ' of use the quantity is 0.
                x_texte = 112
                Dim modeEmploi As LansaTro.Evremex.DAO.EvremexModeEmploi =
                        EvremexParametresRepository.GetModesEmploi(_evremexRecette.Combinaison.Atelier.Code_atelier, _evremexRecette.Combinaison.Base.Code, _evremexRecette.Combinaison.Formule.CodeFormule)
                Dim quantite As Single = 0

                If Not IsNothing(modeEmploi) Then
                    quantite = Val(modeEmploi.Valeur)
                End If

                Dim quantiteTotale As Single = (quantite * _evremexRecette.NbAnimaux) / 1000
                str = GestionTraduction.Traduire("Distribuer ") & quantiteTotale &
                    GestionTraduction.Traduire(" kg / jour pour ") &
                    _evremexRecette.NbAnimaux & " " & _evremexRecette.Combinaison.Atelier.NomTraduction
                Dim larg5 As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(str, True))
                AddTextAligned(0, str, ConvertX(x_texte), ConvertY(y_texte + h), 0)

                ' The comment block starts 6 mm below the dosage line and uses the same 6 mm row
                ' step.
                ImprimerBlockCommentaires(x_texte, y_texte + 6, deltaY2)
            End If
        End Sub

        ''' <summary>
        ''' Word-wraps the recipe comment into a block 80 mm wide and 18 mm tall below a heading,
        ''' with each line indented 6 mm. With a 6 mm step, lines land at yPos + 6, + 12 and + 18,
        ''' so at most three lines are printed and the rest is dropped. A Nothing or empty comment
        ''' compares equal to "" and exits before the heading is drawn.
        ''' </summary>
        Private Sub ImprimerBlockCommentaires(xPos As Single, yPos As Single, deltaY As Single)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim maxX As Single = 80
            Dim maxY As Single = 18
            Dim h As Single
            Try

                Dim Ligne As String = _evremexRecette.Commentaire  'Avec retour chariot  
                If Ligne = "" Then Exit Sub
                Dim NbMots As Integer
                canvas.SetFontAndSize(bf_helv, 9)
                h = iTextSharp.text.Utilities.PointsToMillimeters(9)
                Dim str As String = GestionTraduction.Traduire("Conseil de votre TC " + StrConv(Declarations.LOGO_SOCIETE, VbStrConv.ProperCase) + " :")

                AddTextAligned(0, str, ConvertX(xPos), ConvertY(yPos + h), 0)
                NbMots = 1
                Dim Mot As String = ""
                Dim MotLigne As String = ""
                Dim stringLigne As String = ""
                Dim xLignePos As Single
                Dim yDec As Single = yPos + deltaY

                Dim yLignePos As Single = yDec
                stringLigne = Ligne
                While (NbMots <= Len(Ligne) And yLignePos <= (yPos + maxY))
                    ' Gathers characters into one word until a space, CR or LF is reached, or
                    ' until the word reaches 78 mm, which cuts an overlong word into pieces.
                    While (stringLigne <> "" And InStr(vbCrLf + " ", Mid(stringLigne, NbMots, 1)) = 0 And iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Mot, True)) < (maxX - 2))
                        Mot = Mot + Mid(stringLigne, NbMots, 1)
                        NbMots = NbMots + 1 'lueur du mot
                    End While

                    If MotLigne = "" Then
                        MotLigne = Mot
                    Else
                        ' A word joins the current line only when the result still fits in 80 mm.
                        ' Otherwise the line is printed, the row advances, and the word starts a
                        ' new line.
                        If iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(MotLigne + Mot, True)) > maxX Then
                            xLignePos = xPos + 6
                            AddTextAligned(0, MotLigne, ConvertX(xLignePos), ConvertY(yLignePos + h), 0)

                            yLignePos += deltaY
                            MotLigne = Mot
                        Else
                            MotLigne = MotLigne + " " + Mot
                        End If
                    End If

                    ' An explicit CR LF forces the current line out even when it is not full.
                    If vbCrLf = Mid(stringLigne, NbMots, 2) Then ' si va à la ligne (vbcrlf)
                        xLignePos = xPos + 6
                        AddTextAligned(0, MotLigne, ConvertX(xLignePos), ConvertY(yLignePos + h), 0)
                        yLignePos += deltaY
                        MotLigne = ""
                    End If

                    Mot = ""
                    ' Steps past the separator so the next pass starts at the following word. For
                    ' CR LF, the LF is skipped on the next pass with an empty word.
                    If InStr(vbCrLf + " ", Mid(stringLigne, NbMots, 1)) > 0 Then NbMots = NbMots + 1 'Mot Suivant 
                End While
                xLignePos = xPos + 6
                ' The last partial line is printed only if it still fits within the 18 mm height.
                If yLignePos <= (yPos + maxY) Then AddTextAligned(0, MotLigne, ConvertX(xLignePos), ConvertY(yLignePos + h), 0)

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Sub

        ''' <summary>
        ''' A nonzero Location loads the recipe by base and formula codes; otherwise it loads by
        ''' recipe id when the product has one. With no id, _evremexRecette keeps its earlier value,
        ''' and if that is Nothing, ImprimerFichierPDF returns False. Price and date fields are not
        ''' changed by this overload.
        ''' </summary>
        Public Sub SetProduit(produit As LansaTro.Produits.Model.ProduitMetier) Implements Model.IImpression.SetProduit
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim repository As IEvremexRepository
            repository = EvremexService.RenvoieRepository()
            Dim mineralController As New MineralController(MineralController.CreerMineralEvremex(repository),
                                                           repository)
            If produit.Location <> 0 Then
                Me._evremexRecette = mineralController.GetEvremexByFormule(produit.GetCodeBase(), produit.GetCodeFormule())
            Else
                Dim codeRecette As Nullable(Of Integer)
                codeRecette = produit.GetCodeRecette()
                If Not IsNothing(codeRecette) Then
                    Me._evremexRecette = mineralController.GetEvremexByID(codeRecette, Nothing)
                End If

            End If

        End Sub
    End Class


End Namespace
