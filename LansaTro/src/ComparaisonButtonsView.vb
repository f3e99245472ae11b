''' <summary>
''' View class pour la gestion des boutons dans l'application
''' </summary>
Public Class ComparaisonButtonsView
    Inherits ButtonsView


    ''' <summary>
    ''' Mettre à jour l'affichage des boutons dans l'IHM
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        ' Close and permutation are always available. Icownic prints with the step-4 print
        ' button, the classic interface with the plain one.
        Me.CacherTousLesBoutonsAction()

        Me.AfficheBtnFermer = System.Windows.Visibility.Visible
        Me.AfficheBtnPermutation = System.Windows.Visibility.Visible
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.AfficheBtnImprimerEtape4 = System.Windows.Visibility.Visible
        Else
            Me.AfficheBtnImprimer = System.Windows.Visibility.Visible
        End If
    End Sub
End Class
