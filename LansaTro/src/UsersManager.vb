''' <summary>
''' The application's user (the technician named in the INI file) and the owner of the data. A
''' technician is accepted only when his stored row exists, is active and, for a login, when the
''' password typed equals the one the program derives for his login (as PwdUtilisateur does).
''' </summary>
Public Class UsersManager
    ''' <summary>
    ''' The technician accepted by the last successful ChangerUtilisateur or ValiderTechnicien.
    ''' </summary>
    Public login As Technicien

    ''' <summary>
    ''' The window title: database, owner and client, with a marker on test versions.
    ''' </summary>
    Public Shared Function GetEnteteApplication() As String
        Dim titre As String = NOM_APPLI & "    (" & REPERTOIRE_BASE & "\" & NOM_BASE & " - " & NOM_TECHNICIEN_BASE & ")"
        titre &= " - " & GestionDonnees.RenvoieNom(CStr(CODE_REGION_BASE), "REGION", "", "", "", False, True, False, "")
        If VERSION_TEST Then titre &= " - VERSION DE TEST "
        Return titre
    End Function

    ''' <summary>
    ''' Reads the user the settings screen writes to the INI file (SOCIETE/TECHNICIEN and
    ''' SOCIETE/CODE_TECHNICIEN).
    ''' </summary>
    Public Shared Sub GetTechnicienIni()
        Dim valeur As String = Space(255)
        Dim taille As Integer = GetPrivateProfileString("SOCIETE", "TECHNICIEN", "", valeur, 255, NOM_FICHIER_INI)
        NOM_TECHNICIEN_INI = Left(valeur, taille)
        valeur = Space(255)
        taille = GetPrivateProfileString("SOCIETE", "CODE_TECHNICIEN", "0", valeur, 255, NOM_FICHIER_INI)
        CODE_TECHNICIEN_INI = CInt(Val(Left(valeur, taille)))
    End Sub

    Public Shared Sub SetTechnicienIni(technicien As Technicien)
        NOM_TECHNICIEN_INI = technicien.NomPrenom
        WritePrivateProfileString("SOCIETE", "TECHNICIEN", NOM_TECHNICIEN_INI, NOM_FICHIER_INI)
        CODE_TECHNICIEN_INI = technicien.Code_technicien
        WritePrivateProfileString("SOCIETE", "CODE_TECHNICIEN", CType(CODE_TECHNICIEN_INI, String), NOM_FICHIER_INI)
    End Sub

    ''' <summary>
    ''' Makes the technician the application's user; premium follows his stored row. The second
    ''' argument is not read.
    ''' </summary>
    Public Shared Sub ValiderChangementUtilisateurApplication(technicien As Technicien, reinitialiser As Boolean)
        SetTechnicienIni(technicien)
        Dim stocke As Technicien = TechnicienModel.GetElementByCode(technicien.Code_technicien)
        VERSION_PREMIUM = Not IsNothing(stocke) AndAlso stocke.Version_premium
    End Sub

    ''' <summary>
    ''' Makes the technician the owner of the data. Only the first argument is read.
    ''' </summary>
    Public Shared Sub ValiderChangementProprietaireBase(technicien As Technicien, utilisateurUnique As Boolean, autre1 As Object, autre2 As Object, autre3 As String, autre4 As Object)
        NOM_TECHNICIEN_BASE = technicien.NomPrenom
        CODE_TECHNICIEN_BASE = technicien.Code_technicien
        CEST_MA_BASE = (CODE_TECHNICIEN_BASE = CODE_TECHNICIEN_INI)
    End Sub

    ''' <summary>
    ''' True when the login names a stored technician and the password is his. The third argument
    ''' is not read.
    ''' </summary>
    Public Function ChangerUtilisateur(saisieLogin As String, saisiePwd As String, proprietaire As Boolean) As Boolean
        If Trim(saisieLogin) = "" Or Trim(saisiePwd) = "" Then
            MsgBox(Traduire("Vous devez indiquer le login et le mot de passe !"))
            Return False
        End If
        Dim technicien As Technicien = TechnicienRepository.GetElementByLogin(LCase(TechnicienModel.NettoyerTexte(saisieLogin)))
        If IsNothing(technicien) Then
            MsgBox(Traduire("L'utilisateur est inconnu"))
            Return False
        End If
        Dim pwd As String = GestionPwd.CreePassword(GestionPwd.RenvoieNomSeriePWD(technicien.Login), GestionPwd.RenvoieDatePwdTechnicienFige, False, "CALTALIN")
        If pwd = "" Or pwd <> TechnicienModel.NettoyerTexte(saisiePwd) Then
            MsgBox(Traduire("Le mot de passe est incorrect"))
            Return False
        End If
        login = technicien
        Return True
    End Function

    ''' <summary>
    ''' The INI user must be a stored, active technician; otherwise the login screen is shown and
    ''' its choice checked again.
    ''' </summary>
    Public Function ValiderTechnicien() As Boolean
        login = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_INI)
        If IsNothing(login) OrElse login.Inactif Then
            AfficheParam(False)
            login = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_INI)
        End If
        Return Not IsNothing(login) AndAlso Not login.Inactif
    End Function
End Class
