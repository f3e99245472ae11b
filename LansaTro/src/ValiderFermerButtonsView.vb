' Confirmation button set: after every action is hidden, only Valider and Fermer are made visible.
Imports System.Windows

Public Class ValiderFermerButtonsView
    Inherits ButtonsView

    Public Overrides Sub MiseAJourAffichageBoutonAction()
        CacherTousLesBoutonsAction()

        'affichage des boutons Valider et Fermer
        AfficheBtnValider = Visibility.Visible
        AfficheBtnFermer = Visibility.Visible
    End Sub
End Class
