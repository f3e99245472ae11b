''' ---------------------------------------------------------------------------------------------
''' Summary: Classe de gestion des boutons de l'ITK
''' ---------------------------------------------------------------------------------------------
Public Class ITKButtonsView
    Inherits ButtonsView

    ''' <summary>
    ''' The buttons depend only on the screen: settings show Fermer, Enregistrer, AjouterProduit and
    ''' Suivant, results show Fermer, Enregistrer, Precedent and Imprimer, and any other screen
    ''' leaves all buttons hidden.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction(ecran As Declarations.EtatEcran, selectedIndex As Integer, location As Declarations.Location)
        Me.CacherTousLesBoutonsAction()
        Select Case ecran
            Case Declarations.EtatEcran.ECRAN_PARAMETRAGE
                Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
                Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                Me.AfficheBtnSuivant = System.Windows.Visibility.Visible
            Case Declarations.EtatEcran.ECRAN_RESULTATS
                Me.AfficheBtnFermer = System.Windows.Visibility.Visible
                Me.AfficheBtnEnregistrer = System.Windows.Visibility.Visible
                Me.AfficheBtnPrecedent = System.Windows.Visibility.Visible
                Me.AfficheBtnImprimer = System.Windows.Visibility.Visible
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Without a screen state, all action buttons stay hidden.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        Me.CacherTousLesBoutonsAction()
    End Sub

End Class
