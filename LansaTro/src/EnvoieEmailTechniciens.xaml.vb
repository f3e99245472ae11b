' A WPF user control that sends one subject and message to each recipient in a list supplied
' through Init, then reports which recipients could not be reached. It behaves like the list mode
' of EnvoieEmail, but it has no single-address or attachment path. The Valider button raises
' Valider only when EnvoyerFichier returns True, and the Fermer button raises Fermer.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Public Class EnvoieEmailTechniciens
    Inherits UserControl

    Private nomFichier As String
    ''' <summary>
    ''' Starts empty, so validating before Init sends nothing; Init then points this field at the
    ''' caller's list.
    ''' </summary>
    Private listeEmails As List(Of TableauEtatVersions) = New List(Of TableauEtatVersions)

    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler

    Public Sub New()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        InitializeComponent()
        ' Runs after InitializeComponent because the controls it receives are only created there.
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitValiderFermer()
    End Sub


    Public Sub Init(sujet As String, message As String, emails As List(Of TableauEtatVersions))
        txtEntete.Text = sujet
        txtCommentaire.Text = message
        listeEmails = emails
    End Sub

    Private Sub btnFermer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        RaiseEvent Fermer(ucBandeauButtons.btnFermer, New EventArgs)
    End Sub

    Private Sub btnValider_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Valider fires whenever the subject check passes, even if some sends failed.
        If EnvoyerFichier() Then
            RaiseEvent Valider(ucBandeauButtons.btnValider, New EventArgs)
        End If
    End Sub


    ''' <summary>
    ''' Returns False only when the subject is empty; otherwise it returns True after the sends are
    ''' attempted.
    ''' </summary>
    Private Function EnvoyerFichier() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        'on vérifie si le sujet est rempli
        If txtEntete.Text = "" Then
            MsgBox(TraitementChaines.Traduire("Vous devez saisir l'entête"), MsgBoxStyle.OkOnly)
            Return False
        End If

        Mouse.OverrideCursor = Cursors.Wait

        ' With an empty list, nothing is sent and no message appears.
        If listeEmails.Count > 0 Then
            Dim listeNomsPasEnvoyes As New List(Of String)
            For Each tet As TableauEtatVersions In listeEmails
                If EnvoieMessageParMail(tet.Email, txtEntete.Text, txtCommentaire.Text) = False Then
                    ' Each failure is recorded as "Nom Prenom" and the loop carries on. For
                    ' example, two failures out of five give a message with two names, one per
                    ' line.
                    listeNomsPasEnvoyes.Add(tet.Nom & " " & tet.Prenom)
                End If
            Next
            If listeNomsPasEnvoyes.Count = 0 Then
                MsgBox(TraitementChaines.Traduire("Envoi terminé !"))
            Else
                Dim message As String = TraitementChaines.Traduire("Impossible d'envoyer un message aux techniciens :")
                For Each nom As String In listeNomsPasEnvoyes
                    message += vbNewLine + nom
                Next
                MsgBox(message)
            End If
        End If

        ' Clears the wait cursor set before the loop.
        Mouse.OverrideCursor = Nothing
        Return True
    End Function

End Class
