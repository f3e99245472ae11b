Imports itextsharp.text
Imports itextsharp.text.pdf
Imports System.IO
Imports LansaTro.Rations.Impression.Model

Namespace Rations.Impression.Model

    ''' <summary>
    ''' Contient les élements de base pour la création de tout élement de rapport PDF Assistant Fibre
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ImpressionBase

        ''' <summary>
        ''' Contient le modèle de calculs reçu de Jalvelio.
        ''' </summary>
        ''' <remarks></remarks>
        Friend RationEnCours As Ration
        ''' <summary>
        ''' Document Acrobat
        ''' </summary>
        ''' <remarks></remarks>
        Friend doc As Document
        ''' <summary>
        ''' Objet servant à dessiner sur le document.
        ''' </summary>
        ''' <remarks></remarks>
        Friend canvas As PdfContentByte
        ''' <summary>
        ''' nom de l'élément image en cas de problème sur Jalvelio 
        ''' par exemple dans le rapport bilan OBLIGATOIRE OU DEFI par le remplacement de cette image 
        ''' par une image vierge
        ''' </summary>
        ''' <remarks></remarks>
        Friend nomImage As String = ""
        Friend pdfWriter As PdfWriter
        ''' <summary>
        ''' Contient la hauteur réelle du tableau à afficher.
        ''' </summary>
        ''' <remarks></remarks>
        Friend TableHeight As Single
        ''' <summary>
        ''' Permet de lier l'entête JALVELIO sur chaque page
        ''' </summary>
        ''' <remarks></remarks>
        Friend stamper As PdfStamper

        Private bf_helv_str As String = Declarations.REP_APPLI & "/Ressources/Fonts/Helvetica.ttf"
        ''' <summary>
        ''' Fonts are built when the object is created, so a missing TTF file makes construction
        ''' fail. IDENTITY_H with EMBEDDED writes Unicode glyphs and carries the font inside the
        ''' PDF.
        ''' </summary>
        Friend bf_helv As BaseFont = BaseFont.CreateFont(bf_helv_str, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
        Friend helvetica As iTextSharp.text.Font = New iTextSharp.text.Font(bf_helv, 10, iTextSharp.text.Font.NORMAL, BaseColor.BLACK)

        Private bf_helv_bold_str As String = Declarations.REP_APPLI & "/Ressources/Fonts/Helvetica-Bold.ttf"
        Friend bf_helv_bold As BaseFont = BaseFont.CreateFont(bf_helv_bold_str, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
        Friend helveticaBold As iTextSharp.text.Font = New iTextSharp.text.Font(bf_helv_bold, 10, iTextSharp.text.Font.NORMAL, BaseColor.BLACK)

        Private bf_helv_italic_str As String = Declarations.REP_APPLI & "/Ressources/Fonts/Helvetica-Oblique.ttf"
        Friend bf_helv_italic As BaseFont = BaseFont.CreateFont(bf_helv_italic_str, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
        Friend helveticaItalic As iTextSharp.text.Font = New iTextSharp.text.Font(bf_helv_italic, 10, iTextSharp.text.Font.NORMAL, BaseColor.BLACK)

        Private bf_helv_bold_italic_str As String = Declarations.REP_APPLI & "/Ressources/Fonts/Helvetica-Bold Oblique.ttf"
        Friend bf_helv_bold_italic As BaseFont = BaseFont.CreateFont(bf_helv_bold_italic_str, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
        Friend helveticaBoldItalic As iTextSharp.text.Font = New iTextSharp.text.Font(bf_helv_bold_italic, 10, iTextSharp.text.Font.NORMAL, BaseColor.BLACK)

#Region "Methodes de base"
        ''' <summary>
        ''' Renvoie les données de calcul de l'étape de calcul configurée sur un module pour une page donnée.
        ''' </summary>
        ''' <param name="noPage">Numéro de la page (0 = première) (exemple : 1 est la page 2) </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function RenvoieDonneesModele(ByVal noPage As Integer, Optional isIndicateurCommun As Boolean = False) As DonneesCalcul
            Dim noEtapeCalculModele, noNiveauCIModele As Integer
            Dim etapeCalculModele As EtapeCalcul
            Dim niveauCIModele As DonneesCalcul
            niveauCIModele = Nothing
            ' Only pages 0 to 2 are mapped. Any other noPage leaves both codes at 0, so the lookup
            ' normally ends on the 4.5 fallback.
            If noPage = 0 Then
                ' .Value throws if the page step code is empty. CInt(Val(...)) takes the leading
                ' number and rounds it, so "3.6" gives 4 and text with no leading number gives 0.
                noEtapeCalculModele = RationEnCours.ModeleX.Code_etape_page1.Value
                noNiveauCIModele = CInt(Val(RationEnCours.ModeleX.Code_niveau_CI_page1))
            End If
            If noPage = 1 Then
                noEtapeCalculModele = RationEnCours.ModeleX.Code_etape_page2.Value
                noNiveauCIModele = CInt(Val(RationEnCours.ModeleX.Code_niveau_CI_page2))
            End If
            If noPage = 2 Then
                noEtapeCalculModele = RationEnCours.ModeleX.Code_etape_page3.Value
                noNiveauCIModele = CInt(Val(RationEnCours.ModeleX.Code_niveau_CI_page3))
            End If
            'Si l'étape est avant ou égale à 9, alors on ne tient pas compte des niveaux CI.
            etapeCalculModele = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Code_etape_calcul = noEtapeCalculModele Select rat).SingleOrDefault
            ' CI levels only apply to steps above 9 that exist in the list, and never to common
            ' indicators. A step of 9 or below always returns its own Donnees.
            If (noEtapeCalculModele > 9 AndAlso Not IsNothing(etapeCalculModele)) And isIndicateurCommun = False Then
                niveauCIModele = (From niv In etapeCalculModele.ListeNiveauCI Where niv.Code_niveau_CI = noNiveauCIModele Select niv.Donnees).SingleOrDefault
                If IsNothing(niveauCIModele) Then
                    ' No matching CI level on the step falls back to the data of the step numbered
                    ' 4.5.
                    etapeCalculModele = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Numero = 4.5 Select rat).SingleOrDefault
                    niveauCIModele = etapeCalculModele.Donnees
                End If
            End If
            ' And binds tighter than Or here. The Numero 4.5 step is used when the configured step
            ' is not found, or when a common indicator is asked for a step above 9.
            If IsNothing(etapeCalculModele) Or noEtapeCalculModele > 9 And isIndicateurCommun = True Then
                etapeCalculModele = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Numero = 4.5 Select rat).SingleOrDefault
            End If
            If IsNothing(niveauCIModele) Then niveauCIModele = etapeCalculModele.Donnees
            Return niveauCIModele
        End Function

        ''' <summary>
        ''' Affiche un texte selon la configuration d'alignement et centré sur X/Y, qu'il soit de 1 seule ligne ou multiligne.
        ''' </summary>
        ''' <param name="alignment">Constante de type iTextSharp.text.Element.ALIGN_CENTER, iTextSharp.text.Element.ALIGN_LEFT, iTextSharp.text.Element.ALIGN_RIGHT</param>
        ''' <param name="text">Texte</param>
        ''' <param name="x">position X</param>
        ''' <param name="y">position Y</param>
        ''' <param name="rotation">rotation en degré</param>
        ''' <remarks></remarks>
        Friend Sub AddTextAligned(ByVal alignment As Integer, ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal rotation As Single)
            ' Nothing compares equal to "" in VB, so both null and empty text draw nothing.
            If Not text = "" Then
                ' Saving and restoring the state keeps text settings changed here from leaking
                ' into later drawing. The caller must already have set a font and size on canvas.
                canvas.SaveState()
                canvas.BeginText()
                canvas.ShowTextAligned(alignment, text, x, y, rotation)
                canvas.EndText()
                canvas.RestoreState()
            End If
        End Sub

        ''' <summary>
        ''' Renvoie un objet URL de type File vers l'image bandeau bas du logo.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetURL() As Uri
            Dim fichier As String = Declarations.GestionInterfaces.ApplicationJalveLio.GetBandeauBasPas
            ' Returns Nothing when no banner path is configured or the file is absent, so callers
            ' must test the result. A relative path would make the Uri constructor throw.
            If fichier <> "" Then
                If System.IO.File.Exists(fichier) Then
                    Return New Uri(fichier, UriKind.Absolute)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Inversion de l'axe Y car en CAD, c'est inversé...  Conversion d'une distance en millimètre en pt.  
        ''' </summary>
        ''' <param name="y"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ConvertY(ByVal y As Single) As Single
            ' Page origin is bottom-left, so the millimetre offset is measured down from the top
            ' edge. For example, 10 mm is about 28.35 pt, giving 813.65 on an 842 pt high page.
            Return doc.PageSize.Height - Utilities.MillimetersToPoints(y)
        End Function

        ''' <summary>
        ''' Conversion d'une distance en millimètre en pt.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ConvertX(ByVal x As Single) As Single
            Return Utilities.MillimetersToPoints(x)
        End Function

        ''' <summary>
        ''' Renvoie la largeur du bouton donné en modèle.
        ''' </summary>
        ''' <param name="myBouton">Régle pour "largeur"</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function RenvoieLargeur(ByVal myBouton As ModeleBouton) As Integer
            Dim BoutonDefaut As BoutonApplicationJalvelio
            Dim largeurReturn As Integer = 0

            ' A model button without an illustration is matched against the database row whose
            ' Code_illustration is 0.
            If IsNothing(myBouton.Code_illustration) Then
                BoutonDefaut = (From rat In Declarations.db.BoutonApplicationJalvelio
                    Where rat.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application _
                    And rat.Code_bouton = myBouton.Code_bouton _
                    And rat.Code_illustration = 0).FirstOrDefault
            Else
                BoutonDefaut = (From rat In Declarations.db.BoutonApplicationJalvelio
                                Where rat.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application _
                                And rat.Code_bouton = myBouton.Code_bouton _
                                And rat.Code_illustration = myBouton.Code_illustration).FirstOrDefault
            End If
            ' A non-zero database width takes precedence over the width stored on BoutonX.
            If Not IsNothing(BoutonDefaut) Then
                largeurReturn = CInt(Val(BoutonDefaut.Largeur_pc))
            End If
            ' Without BoutonX the result is always 0, even when the database row has a width.
            If IsNothing(myBouton.BoutonX) Then
                Return 0
            Else
                ' A database width of 0, a non-numeric width or a missing row falls back to the
                ' BoutonX width.
                If largeurReturn = 0 Then
                    largeurReturn = CInt(Val(myBouton.BoutonX.Largeur_pc))
                End If
                Return largeurReturn
            End If
        End Function
        ''' <summary>
        ''' Renvoie la hauteur du bouton donné en modèle.
        ''' </summary>
        ''' <param name="myBouton"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function RenvoieHauteur(ByVal myBouton As ModeleBouton) As Integer
            Dim BoutonDefaut As BoutonApplicationJalvelio
            Dim hauteurReturn As Integer
            hauteurReturn = 0
            If IsNothing(myBouton.Code_illustration) Then
                BoutonDefaut = (From rat In Declarations.db.BoutonApplicationJalvelio
                    Where rat.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application _
                    And rat.Code_bouton = myBouton.Code_bouton _
                    And rat.Code_illustration = 0).FirstOrDefault
            Else
                BoutonDefaut = (From rat In Declarations.db.BoutonApplicationJalvelio
                                Where rat.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application _
                                And rat.Code_bouton = myBouton.Code_bouton _
                                And rat.Code_illustration = myBouton.Code_illustration).FirstOrDefault
            End If
            ' Same precedence as the width: a non-zero database height wins, then BoutonX, and no
            ' BoutonX gives 0.
            If Not IsNothing(BoutonDefaut) Then
                hauteurReturn = CInt(Val(BoutonDefaut.Hauteur_pc))
            End If
            If IsNothing(myBouton.BoutonX) Then
                Return 0
            Else
                If hauteurReturn = 0 Then
                    hauteurReturn = CInt(Val(myBouton.BoutonX.Hauteur_pc))
                End If
                Return hauteurReturn
            End If
        End Function
#End Region

    End Class

End Namespace
