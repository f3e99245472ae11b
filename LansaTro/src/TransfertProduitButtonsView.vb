' Button set for transferring products: every action is hidden except Fermer and Suivant, and
' Suivant carries a translated tooltip.
Imports System.Windows

Public Class TransfertProduitButtonsView
    Inherits ButtonsView

    Public Property TooltipSuivant As String = Traduire("Transférer des produits sélectionnés")

    Public Overrides Sub MiseAJourAffichageBoutonAction()
        CacherTousLesBoutonsAction()

        'affichage des boutons Suivant et Fermer
        AfficheBtnFermer = Visibility.Visible
        AfficheBtnSuivant = Visibility.Visible
    End Sub
End Class
