''' <summary>
''' View class pour la gestion des boutons dans l'application
''' </summary>
Public Class ExitOnlyView
    Inherits ButtonsView

    ''' <summary>
    ''' Mettre à jour l'affichage des boutons dans l'IHM
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        ' Close is the only button. Everything is hidden first, so nothing remains from a
        ' previous screen.
        Me.CacherTousLesBoutonsAction()
        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
    End Sub

End Class
