''' <summary>
''' Sets which action buttons this screen shows through the visibility properties inherited from
''' ButtonsView. Both methods first call CacherTousLesBoutonsAction and then make only their chosen
''' buttons visible.
''' </summary>
Public Class ButtonsAjoutEvremex
    Inherits ButtonsView

    ''' <summary>
    ''' Shows a fixed set of buttons (close, email, PDF and print), whatever state the screen is in.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        CacherTousLesBoutonsAction()
        AfficheBtnFermer = System.Windows.Visibility.Visible
        AfficheBtnEmail = System.Windows.Visibility.Visible
        AfficheBtnPdf = System.Windows.Visibility.Visible
        AfficheBtnImprimer = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>Print buttons once the workshop is chosen; a saved mineral can also be deleted.</summary>
    Public Sub MiseAJourAffichageBoutonEvremex(ecran As EnumsApplication.EtatEcran, selectedIndex As Integer, location As EnumsApplication.Location, atelierChoisi As Boolean)
        CacherTousLesBoutonsAction()
        AfficheBtnFermer = System.Windows.Visibility.Visible
        ' Without a chosen workshop, only the close button is made visible.
        If Not atelierChoisi Then Return
        AfficheBtnEmail = System.Windows.Visibility.Visible
        AfficheBtnPdf = System.Windows.Visibility.Visible
        AfficheBtnImprimer = System.Windows.Visibility.Visible
        If ecran = EnumsApplication.EtatEcran.MODIFICATION Then AfficheBtnSupprimer = System.Windows.Visibility.Visible
    End Sub

End Class
