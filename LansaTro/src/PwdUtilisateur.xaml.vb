Imports System.Windows.Controls.Primitives

''' <summary>
''' Login dialog that checks a technician's login and password and reports the outcome through
''' events. Init clears both fields and runs the technician data update check. The Validate handler
''' looks the technician up by cleaned, lowercased login, computes the expected password, and on a
''' match stores the technician in login and raises Valider. Close only raises Fermer.
''' </summary>
Class PwdUtilisateur
    Public Event Valider()
    Public Event Fermer()
    Public login As Technicien
    Public isUtilisateur As Boolean

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        Me.InitializeComponent()
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitValiderFermer()
    End Sub

    Public Sub Init(ByVal isUtilisateur As Boolean)
        Me.isUtilisateur = isUtilisateur
        txtLogin.Text = ""
        txtPwd.Text = ""
        Dim g = New GestionMAJDonnees
        g.VerifierMAJTechnicien()
    End Sub

    Private Sub ucBandeauButtons_BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

        ' Both fields must be non-blank after trimming before any lookup happens.
        If Trim(txtLogin.Text) = "" Or Trim(txtPwd.Text) = "" Then
            MsgBox("Vous devez indiquer le login et le mot de passe !")
        Else        'Teste si le login existe
            Dim username As String = LCase(TechnicienModel.NettoyerTexte(txtLogin.Text))
            Dim leTechnicien = TechnicienRepository.GetElementByLogin(username)
            Dim pwd As String

            If IsNothing(leTechnicien) Then
                MsgBox(TraitementChaines.Traduire("L'utilisateur est inconnu"))
            Else
                txtPwd.Text = TechnicienModel.NettoyerTexte(txtPwd.Text)
                ' The expected password is not stored; it is derived from the technician's login
                ' and a fixed date, then compared with the cleaned entry.
                pwd = GestionPwd.CreePassword(GestionPwd.RenvoieNomSeriePWD(leTechnicien.Login), GestionPwd.RenvoieDatePwdTechnicienFige, False, "CALTALIN")

                ' When DEVELOPPEUR is true, any password is accepted.
                If pwd = txtPwd.Text Or DEVELOPPEUR Then
                    ' login is set before raising Valider so that handlers can read the chosen
                    ' technician.
                    login = leTechnicien
                    RaiseEvent Valider()
                Else
                    MsgBox(TraitementChaines.Traduire("Le mot de passe est incorrect"))
                End If
            End If
        End If
    End Sub

    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        RaiseEvent Fermer()
    End Sub

End Class
