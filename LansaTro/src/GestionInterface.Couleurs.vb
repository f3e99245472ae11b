''' <summary>
''' The colours, fonts and title style of the forms, read by the screens as
''' {x:Static GestionInterface.Nom}; the colours are those of the application's theme.
''' </summary>
Partial Public Class GestionInterface
    Public Shared ReadOnly Couleur_Genet As Brush = Figee(New SolidColorBrush(Color.FromRgb(&H1F, &H6E, &H43)))
    Public Shared ReadOnly CouleurSep_Genet As Brush = Couleur_Genet
    Public Shared ReadOnly CouleurTexte_Genet As Brush = Couleur_Genet
    Public Shared ReadOnly CouleurTexte_couleur As Color = Colors.Black
    Public Shared ReadOnly FONDFORMCLAIR_SANDICONNECT As Brush = Figee(New SolidColorBrush(Color.FromRgb(&HE8, &HF3, &HEC)))
    Public Shared ReadOnly FONDCOMPLEMENTCLAIR_SANDICONNECT As Brush = FONDFORMCLAIR_SANDICONNECT
    Public Shared ReadOnly FONDCOMPLEMENTTPRECIS_SANDICONNECT As Brush = Figee(New SolidColorBrush(Color.FromRgb(&HDC, &HEB, &HE1)))
    Public Shared ReadOnly Font_Titre As New FontFamily("Segoe UI Semibold")
    Public Shared ReadOnly Font_Data As New FontFamily("Segoe UI")
    Public Shared ReadOnly Style_Titre_Form As Style = TitreForm()

    Private Shared Function Figee(ByVal pinceau As SolidColorBrush) As Brush
        ' Frozen, a brush can be shared by every screen and thread.
        pinceau.Freeze()
        Return pinceau
    End Function

    Private Shared Function TitreForm() As Style
        Dim titre As New Style(GetType(TextBlock))
        titre.Setters.Add(New Setter(TextBlock.FontFamilyProperty, Font_Titre))
        titre.Setters.Add(New Setter(TextBlock.FontSizeProperty, 20.0))
        titre.Setters.Add(New Setter(TextBlock.ForegroundProperty, Couleur_Genet))
        titre.Seal()
        Return titre
    End Function
End Class
