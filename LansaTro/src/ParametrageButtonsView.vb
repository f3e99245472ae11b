''' ---------------------------------------------------------------------------------------------
''' Summary: Classe de gestion des boutons pour l'interface de paramétrage stock et section de l'ITK
''' ---------------------------------------------------------------------------------------------
Public Class ParametrageButtonsView
    Inherits ButtonsView

    ''' <summary>
    ''' Defaults to ELEVEUR when the parameterless constructor is used; only REGIONAL changes the
    ''' result of the button update.
    ''' </summary>
    Private location As Declarations.Location = Declarations.Location.ELEVEUR

    Public Overrides Property AjouterToolTip As String = TraitementChaines.Traduire("Ajouter", False, False, "")

    Public Sub New()


    End Sub
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="location">Ecran parent à savoir ECRAN_EXPLOITATION ou ECRAN_ADMINISTRATION</param>
    Public Sub New(ByVal location As Declarations.Location)
        ' The value is kept for the whole life of the view and read at the end of every update.
        Me.location = location
    End Sub

    ''' <summary>
    ''' Mettre à jour l'affichage des boutons dans l'IHM
    ''' </summary>
    ''' <param name="ecran"></param>
    ''' <param name="selectedIndex"></param>
    ''' <param name="location"></param>
    Public Overrides Sub MiseAJourAffichageBoutonAction(ecran As Declarations.EtatEcran, selectedIndex As Integer, location As Declarations.Location)
        ' Starts from all buttons hidden, then enables buttons by screen state and by whether a
        ' row is selected; the location argument is not read, the field set by the constructor is
        ' used instead.
        Me.CacherTousLesBoutonsAction()
        Select Case ecran
            ' In list consultation, AjouterProduit and Fermer are shown, and Modifier and
            ' Supprimer are added once a row is selected.
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                Select Case ecran
                    Case Declarations.EtatEcran.CONSULTATION_LISTE
                        Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                    Case Declarations.EtatEcran.CONSULTATION_FICHE
                        If EST_RESPONSABLE_REGION Then
                            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                        End If
                    Case Declarations.EtatEcran.MODIFICATION
                        If ADMINISTRATEUR Or EST_RESPONSABLE_NATION Then
                            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                        End If
                    Case Declarations.EtatEcran.AJOUT
                        If ADMINISTRATEUR Then
                            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Visible
                        End If
                End Select
                Me.AfficheBtnFermer = System.Windows.Visibility.Visible

                ' A selectedIndex of -1 means no row is selected, so no row action is offered.
                If selectedIndex <> -1 Then
                    Select Case ecran
                        Case Declarations.EtatEcran.CONSULTATION_LISTE
                            Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                            Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                        Case Declarations.EtatEcran.CONSULTATION_FICHE
                            If EST_RESPONSABLE_REGION Then
                                Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                            Else
                                Me.AfficheBtnAfficherFiche = System.Windows.Visibility.Visible
                            End If
                        Case Declarations.EtatEcran.MODIFICATION
                            If ADMINISTRATEUR Or EST_RESPONSABLE_NATION Then
                                Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                            Else
                                Me.AfficheBtnAfficherFiche = System.Windows.Visibility.Visible
                            End If
                        Case Declarations.EtatEcran.AJOUT
                            If ADMINISTRATEUR Then
                                Me.AfficheBtnModifier = System.Windows.Visibility.Visible
                                Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                            Else
                                Me.AfficheBtnAfficherFiche = System.Windows.Visibility.Visible
                            End If
                    End Select
                End If

            ' Viewing or adding a single record only allows closing.
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                Me.AfficheBtnFermer = System.Windows.Visibility.Visible

            Case Declarations.EtatEcran.AJOUT
                Me.AfficheBtnFermer = System.Windows.Visibility.Visible
            ' Modifying a record allows deleting it as well as closing.
            Case Declarations.EtatEcran.MODIFICATION
                Me.AfficheBtnSupprimer = System.Windows.Visibility.Visible
                Me.AfficheBtnFermer = System.Windows.Visibility.Visible
        End Select
        ' Applied after the screen rules so that, in the regional location, adding and deleting
        ' are removed whatever was enabled above; for example, a selected row in the regional list
        ' keeps only Modifier and Fermer.
        If Me.location = Declarations.Location.REGIONAL Then
            Me.AfficheBtnAjouterProduit = System.Windows.Visibility.Collapsed
            Me.AfficheBtnSupprimer = System.Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' With no screen state, every action button stays hidden.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        Me.CacherTousLesBoutonsAction()
    End Sub

End Class
