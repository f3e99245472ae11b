''' <summary>
''' A credential prompt that checks a login and password through UsersManager and reports to its
''' host only through the Valider and Fermer events. The host calls Init before each use to clear
''' both fields, store the isUtilisateur mode and attempt a technician update check whose exceptions
''' are ignored. On success the manager's login is copied into the public login field and
''' ParamAppliValide is set before Valider is raised, so handlers can already read login.
''' </summary>
Public Class ChangerUser
    Public Event Valider()
    Public Event Fermer()
    ''' <summary>
    ''' technicien en cours de connexion ou à changer
    ''' </summary>
    Public login As Technicien
    Public isUtilisateur As Boolean

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ucBandeauButtons.InitValiderFermer()

        ' Add any initialization after the InitializeComponent() call.
        txtLogin.Text = ""
        txtPwd.Text = ""
    End Sub

#Region "Events"

    Private Sub ucBandeauButtons_BtnValiderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim userMngr As UsersManager
        userMngr = New UsersManager

        ' isUtilisateur is passed negated; when the check fails nothing is raised and both fields
        ' keep their text.
        If userMngr.ChangerUtilisateur(txtLogin.Text, txtPwd.Text, Not isUtilisateur) Then
            login = userMngr.login
            ParamAppliValide = True
            RaiseEvent Valider()
        End If
    End Sub

    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        RaiseEvent Fermer()
    End Sub
#End Region

#Region "Functions"
    Public Sub Init(ByVal isUtilisateur As Boolean)
        Me.isUtilisateur = isUtilisateur
        txtLogin.Text = ""
        txtPwd.Text = ""

        Try
            Dim gestionMAJ As GestionMAJDonnees = New GestionMAJDonnees()

            gestionMAJ.VerifierMAJTechnicien(False)
        Catch ex As Exception
            ' Rien, On passe
        End Try
    End Sub

#End Region
End Class
