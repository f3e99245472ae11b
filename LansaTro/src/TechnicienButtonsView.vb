' Sets which action buttons a technician screen shows. Visibility depends on the screen state,
' whether a row is selected, and the role flags. Every call first hides all buttons, so each state
' starts from a blank set.
Imports System.Windows

Public Class TechnicienButtonsView
    Inherits ButtonsView

    Public Overrides Property AjouterToolTip As String = Traduire("Ajouter")

    Public Overrides Sub MiseAJourAffichageBoutonAction(ecran As EtatEcran, selectedIndex As Integer, location As Location)
        CacherTousLesBoutonsAction()

        Select Case ecran
            Case EtatEcran.CONSULTATION_LISTE
                ' An index of -1 means no row is selected. In that case only adding is offered,
                ' and only to the two broader roles.
                If selectedIndex <> -1 Then
                    'affichage du bouton modifier si Admin ou Sami ou responsable de région
                    If ADMINISTRATEUR Or SAMIE Then
                        AfficheBtnModifier = Visibility.Visible
                        AfficheBtnAjouterProduit = Visibility.Visible
                        AfficheBtnSupprimer = Visibility.Visible
                    ElseIf EST_RESPONSABLE_REGION Then
                        AfficheBtnModifier = Visibility.Visible
                    End If
                Else
                    'affichage du bouton ajouter si Admin ou Sami
                    If ADMINISTRATEUR Or SAMIE Then
                        AfficheBtnAjouterProduit = Visibility.Visible
                    End If
                End If
            ' A detail view gets no extra action buttons, only Fermer below.
            Case EtatEcran.CONSULTATION_FICHE
            Case EtatEcran.AJOUT
                AfficheBtnEmail = Visibility.Visible
            Case EtatEcran.MODIFICATION
                'affichage du bouton Supprimer et Email si Admin ou Sami
                If ADMINISTRATEUR Or SAMIE Then
                    AfficheBtnEmail = Visibility.Visible
                    AfficheBtnSupprimer = Visibility.Visible
                End If
        End Select

        ' Fermer is shown in every screen state handled by this overload.
        AfficheBtnFermer = Visibility.Visible
    End Sub

    ''' <summary>
    ''' This overload only hides everything, so Fermer stays hidden too.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        CacherTousLesBoutonsAction()
    End Sub
End Class
