''' <summary>
''' Reads and writes per-user registry values under one fixed key: the ini technician name and code,
''' a password date and an evaluation limit date. The technician values are stored encrypted through
''' GestionPwd, and their value names depend on whether the Icownic interface is active. The getters
''' fall back to the Sandifeed name when the Icownic value is empty, while the savers write only
''' under the name of the active variant. ValiderDateProtectionSandifeed sets DATE_PASSWORD, which
''' ValiderVersionLimite then reads. ValiderVersionLimite computes DLIM from marker files and the
''' registry and ends the process once that date has passed.
''' </summary>
Public Class MyRegistreManager

    Public Shared Function GetChemin() As String
        Return "Software\Microsoft\Windows\CurrentVersion\WallobeeS2"
    End Function
    Public Shared Function GetCheminDatePwd() As String
        Return "WallobeeW"
    End Function
    Public Shared Function GetCheminVersionLimite() As String
        Return "WallobeeD"
    End Function

  

    Public Shared Function GetCheminNomTechnicienIniSandifeed() As String
        Return "WallobeeN"
    End Function
    Public Shared Function GetCheminCodeTechnicienIniSandifeed() As String
        Return "WallobeeC"
    End Function

    Public Shared Function GetCheminNomTechnicienIniIcownic() As String
        Return "WallobeeNI"
    End Function
    Public Shared Function GetCheminCodeTechnicienIniIcownic() As String
        Return "WallobeeCI"
    End Function

    ''' <summary>
    ''' With Icownic active this returns "WallobeeNI", otherwise "WallobeeN";
    ''' GetCheminCodeTechnicienIni makes the same choice between "WallobeeCI" and "WallobeeC".
    ''' </summary>
    Public Shared Function GetCheminNomTechnicienIni() As String

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Return GetCheminNomTechnicienIniIcownic()
        Else
            Return GetCheminNomTechnicienIniSandifeed()
        End If

    End Function

    Public Shared Function GetCheminCodeTechnicienIni() As String

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Return GetCheminCodeTechnicienIniIcownic()
        Else
            Return GetCheminCodeTechnicienIniSandifeed()
        End If
    End Function


    Public Shared Function GetTechnicienIni() As String

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim cheminReg As String
        Dim chemin As String
        Dim tech As String

        cheminReg = GetChemin()
        chemin = GetCheminNomTechnicienIni()

        tech = LitValeurRegistre(&H80000001, cheminReg, chemin)

        ' When the Icownic value is empty, the Sandifeed value is tried as a fallback. When the
        ' Sandifeed variant is active and its value is empty, the function returns "" with no
        ' fallback.
        If tech = "" Then
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                chemin = GetCheminNomTechnicienIniSandifeed()
                tech = LitValeurRegistre(&H80000001, cheminReg, chemin)
                If tech <> "" Then
                    Return GestionPwd.Decrypt(tech)
                End If
            End If
        Else
            ' The stored text is encrypted, so it is decrypted before being returned.
            Return GestionPwd.Decrypt(tech)
        End If


        Return ""

    End Function

    Public Shared Function GetCodeTechnicienIni() As String

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim cheminReg As String
        Dim chemin As String
        Dim tech As String

        cheminReg = GetChemin()
        chemin = GetCheminCodeTechnicienIni()

        tech = LitValeurRegistre(&H80000001, cheminReg, chemin)

        ' The fallback rule is the same as in GetTechnicienIni, applied here to the code value
        ' names.
        If tech = "" Then
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                chemin = GetCheminCodeTechnicienIniSandifeed()
                tech = LitValeurRegistre(&H80000001, cheminReg, chemin)
                If tech <> "" Then
                    Return GestionPwd.Decrypt(tech)
                End If
            End If
        Else
            Return GestionPwd.Decrypt(tech)
        End If


        Return ""
    End Function

    Public Shared Sub SaveTechnicienIni()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim val As String
        Dim chemin As String
        Dim cheminReg As String
        Dim resu As Boolean

        cheminReg = GetChemin()
        chemin = GetCheminNomTechnicienIni()

        ' The result of the write is kept in resu but never checked, so a failed write passes
        ' silently.
        val = GestionPwd.Encrypt(NOM_TECHNICIEN_INI)
        resu = EcritValeurRegistre(&H80000001, cheminReg, chemin, val)

    End Sub

    Public Shared Sub SaveCodeTechnicienIni()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim val As String
        Dim chemin As String
        Dim cheminReg As String
        Dim resu As Boolean

        cheminReg = GetChemin()
        chemin = GetCheminCodeTechnicienIni()

        ' CODE_TECHNICIEN_INI is converted to text before encryption because the registry value is
        ' a string.
        val = GestionPwd.Encrypt(CStr(CODE_TECHNICIEN_INI))
        resu = EcritValeurRegistre(&H80000001, cheminReg, chemin, val)

    End Sub


    Public Shared Sub ValiderDateProtectionSandifeed()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim dte As String
        Dim chemin As String
        Dim cheminReg As String

        cheminReg = GetChemin()
        chemin = GetCheminDatePwd()
        Dim resu As Boolean

        dte = LitValeurRegistre(&H80000001, cheminReg, chemin)

        ' On first run, the current time is stored as an OLE Automation date number, and
        ' DATE_PASSWORD becomes now.
        If dte = "" Then
            resu = EcritValeurRegistre(&H80000001, cheminReg, chemin, Date.Now.ToOADate.ToString)
            If Not resu Then MsgBox(TraitementChaines.Traduire("Impossible d'écrire la date dans la base de registre !"))
            DATE_PASSWORD = Date.Now

        Else
            ' If the stored value cannot be parsed, DATE_PASSWORD falls back to now instead of
            ' raising an error.
            Try
                DATE_PASSWORD = Date.Parse(dte)
            Catch ex As Exception
                DATE_PASSWORD = Date.Now
            End Try
        End If

    End Sub


    Friend Shared Sub ValiderVersionLimite()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim dte As String
        Dim chemin As String
        Dim cheminReg As String

        cheminReg = GetChemin()
        chemin = GetCheminVersionLimite()

        ' The default limit is 90 days from now, and it stays in force when no registry value is
        ' found later.
        DLIM = Date.Now.AddDays(90)

        ' An .ULL marker in either folder writes a limit 10000 days ahead, and the file is then
        ' deleted so that it acts only once.
        If System.IO.File.Exists(REP_INI + "\SDIFEED.ULL") Or System.IO.File.Exists(REP_APPLI + "\SDIFEED.ULL") Then
            EcritValeurRegistre(&H80000001, cheminReg, chemin, Date.Now.AddDays(10000).ToOADate.ToString)
            ' If the marker exists in both folders, only the one in the ini folder is deleted on
            ' this run.
            If Dir(REP_INI + "\SDIFEED.ULL") <> "" Then
                System.IO.File.Delete(REP_INI + "\SDIFEED.ULL")
            Else
                System.IO.File.Delete(REP_APPLI + "\SDIFEED.ULL")
            End If
        Else
            dte = DATE_PASSWORD.ToString()
            ' The ini folder takes precedence, and the application folder is checked only when the
            ' ini folder has no .DLL marker.
            If Dir(REP_INI + "\SDIFEED.DLL") <> "" Then
                If FileLen(REP_INI + "\SDIFEED.DLL") > 10 Then
                    If Not CLng(LitValeurRegistre(&H80000001, cheminReg, chemin)) Then
                        EcritValeurRegistre(&H80000001, cheminReg, chemin, Date.Now.AddDays(90).ToOADate.ToString)
                    Else
                        DLIM = Date.FromOADate(Single.Parse(dte))
                    End If

                End If

                ' The marker is deleted even when its size is 10 bytes or less and the registry
                ' was left unchanged.
                System.IO.File.Delete(REP_INI + "\SDIFEED.DLL")
            Else
                If Dir(REP_APPLI + "\SDIFEED.DLL") <> "" Then
                    If FileLen(REP_APPLI + "\SDIFEED.DLL") > 10 Then
                        If Not CLng(LitValeurRegistre(&H80000001, cheminReg, chemin)) Then
                            EcritValeurRegistre(&H80000001, cheminReg, chemin, Date.Now.AddDays(90).ToShortDateString)
                        Else
                            DLIM = Date.FromOADate(Single.Parse(dte))
                        End If
                    End If

                    System.IO.File.Delete(REP_APPLI + "\SDIFEED.DLL")
                End If
            End If
        End If

        ' A non-empty registry value overrides every DLIM set above. Example: a stored "45000"
        ' becomes the date 45000 days after 30 December 1899.
        dte = LitValeurRegistre(&H80000001, cheminReg, chemin)

        If dte <> "" Then
            DLIM = Date.FromOADate(Single.Parse(dte))
        End If

        ' Once the limit has passed, a translated message is shown and End terminates the process
        ' at once.
        If Date.Now() > DLIM Then
            MsgBox(TraitementChaines.Traduire("Votre version d'évaluation a expiré, appelez CYNOBEX !"))
            End
        End If

    End Sub

End Class
