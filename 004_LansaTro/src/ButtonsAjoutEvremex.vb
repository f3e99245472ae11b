Public Class ButtonsAjoutEvremex
    Inherits ButtonsView

    Public Overrides Sub MiseAJourAffichageBoutonAction()
        ' Hiding every button first leaves only the four set below visible, whatever the previous
        ' screen showed.
        CacherTousLesBoutonsAction()
        AfficheBtnFermer = System.Windows.Visibility.Visible
        AfficheBtnEmail = System.Windows.Visibility.Visible
        AfficheBtnPdf = System.Windows.Visibility.Visible
        AfficheBtnImprimer = System.Windows.Visibility.Visible
    End Sub

End Class
