' Lets the user choose a login, then switches the application user and the base owner and saves a
' registry flag. Closing instead ends the whole program when Fini is set.
Imports Microsoft.VisualBasic
Class SaisiePWD

    Public Property Fini As Boolean = False

    Public Sub New()
        InitializeComponent()
        ucChangerUser.Init(False)
    End Sub

    Private Sub ucChangerUser_Valider() Handles ucChangerUser.Valider
        UsersManager.ValiderChangementUtilisateurApplication(ucChangerUser.login, False)
        UsersManager.ValiderChangementProprietaireBase(ucChangerUser.login, True, Nothing, Nothing, "", Nothing)
        GestionApplication.SauvegarderValeurRegistre("APPLICATIONS", "NETTOYAGE_APPLI", False)
        Me.Close()
    End Sub

    Private Sub ucChangerUser_Fermer() Handles ucChangerUser.Fermer
        ' With Fini True, End stops the process rather than only closing this window.
        If Fini Then
            End
        End If
        Me.Close()
    End Sub
End Class
