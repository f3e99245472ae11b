''' <summary>
''' View class pour la gestion des boutons dans l'application
''' </summary>
Public Class ValiderOnlyView
    Inherits ButtonsView

    ''' <summary>
    ''' Mettre à jour l'affichage des boutons dans l'IHM
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        ' Validate is the only button, and no Close is offered.
        Me.CacherTousLesBoutonsAction()
        Me.AfficheBtnValider = System.Windows.Visibility.Visible
    End Sub

End Class
