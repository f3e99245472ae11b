' A WPF user control that emails a subject and a message in one of two modes, chosen by which Init
' overload the caller uses. Init(nom) shows the address grid and stores a file name, so one typed
' address gets the file attached. Init(sujet, message, emails) hides that grid and stores a
' recipient list, so each entry gets the same text. In EnvoyerFichier the grid's visibility picks
' the sending branch. The Valider button raises Valider only when EnvoyerFichier returns True, and
' the Fermer button raises Fermer.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Public Class EnvoieEmail
    Inherits UserControl

    Private nomFichier As String
    ''' <summary>
    ''' Starts empty, so list mode sends nothing until Init supplies a list. The second Init then
    ''' points this field at the caller's list.
    ''' </summary>
    Private listeEmails As List(Of TableauEtatVersions) = New List(Of TableauEtatVersions)

    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler

    Public Sub New()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        InitializeComponent()

        ucBandeauButtons.InitValiderFermer()
    End Sub


    ''' <summary>
    ''' File mode: the visible grid makes EnvoyerFichier check txtEmail and pass nomFichier as the
    ''' fourth argument to EnvoieMessageParMail.
    ''' </summary>
    Public Sub Init(nom As String)
        nomFichier = nom
        grdEmail.Visibility = Visibility.Visible
    End Sub


    ''' <summary>
    ''' List mode: collapsing the grid skips the address check and selects the per-recipient loop.
    ''' </summary>
    Public Sub Init(sujet As String, message As String, emails As List(Of TableauEtatVersions))
        txtEntete.Text = sujet
        txtCommentaire.Text = message
        listeEmails = emails
        grdEmail.Visibility = Visibility.Collapsed
    End Sub

    Private Sub btnFermer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The close button itself is the sender, not the button bar.
        RaiseEvent Fermer(ucBandeauButtons.btnFermer, New EventArgs)
    End Sub

    Private Sub btnValider_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Valider depends only on the checks passing, not on whether any mail went out.
        If EnvoyerFichier() Then
            RaiseEvent Valider(ucBandeauButtons.btnValider, New EventArgs)
        End If
    End Sub


    ''' <summary>
    ''' Returns False only after a validation message. Once sending begins it returns True whatever
    ''' the send results, and it reports those results through message boxes.
    ''' </summary>
    Private Function EnvoyerFichier() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        'on vérifie si le mail est correct
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The typed address is checked only in file mode; in list mode addresses come from the
        ' list entries.
        If grdEmail.Visibility = Windows.Visibility.Visible AndAlso VerifieAdresseCourriel(txtEmail.Text) = False Then
            MsgBox(TraitementChaines.Traduire("Email incorrect !"), MsgBoxStyle.OkOnly)
            Return False
        End If

        'on vérifie si le sujet est rempli
        If txtEntete.Text = "" Then
            MsgBox(TraitementChaines.Traduire("Vous devez saisir l'entête"), MsgBoxStyle.OkOnly)
            Return False
        End If

        ' The wait cursor covers every send and is cleared just before returning True.
        Mouse.OverrideCursor = Cursors.Wait

        If grdEmail.Visibility = Windows.Visibility.Collapsed Then
            ' With an empty list, nothing is sent and no message appears, yet the function still
            ' returns True.
            If listeEmails.Count > 0 Then
                Dim listeNomsPasEnvoyes As New List(Of String)
                For Each tet As TableauEtatVersions In listeEmails
                    If EnvoieMessageParMail(tet.Email, txtEntete.Text, txtCommentaire.Text) = False Then
                        ' Failures are collected so the loop still reaches the remaining
                        ' recipients. For example, with three recipients where the second fails,
                        ' the final message lists only that one name.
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
        Else
            ' If this send fails, no message is shown here.
            If EnvoieMessageParMail(txtEmail.Text, txtEntete.Text, txtCommentaire.Text, nomFichier) Then
                MsgBox(TraitementChaines.Traduire("Envoi terminé !"))
            End If
        End If

        Mouse.OverrideCursor = Nothing
        Return True
    End Function

End Class
