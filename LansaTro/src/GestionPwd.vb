Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
''' <summary>
''' Password logic: CreePassword derives an eight-letter password from a numeric key and a date,
''' RenvoieNoSerieDd builds the digit code shown to users, ProposeCle stores a typed password in the
''' INI file, and Krypt, Encrypt and Decrypt transform text.
''' </summary>
Module GestionPwd

#Region "Declarations"
    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, _
    ByVal lpVolumeSerialNumber As Integer, ByVal lpMaximumComponentLength As Integer, ByVal lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Long
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long
#End Region '#Region "Declarations"

    ''' <summary>
    ''' Returns "" for an empty key. The key must be numeric text, since CDbl and Val read it as a
    ''' number. The date defaults to today and the target name defaults to the upper-cased
    ''' NOM_APPLI.
    ''' </summary>
    Public Function CreePassword(ByVal cle As String, Optional ByVal dateDemande As Nullable(Of Date) = Nothing, _
                                    Optional ByVal onPasse As Boolean = False, _
                                    Optional ByVal Nom_appli_dest As String = "") As String
        Dim CleCouple() As String, pass(8) As Single
        Dim date_magik As Single
        Dim inDate As Date
        Dim s As String
        Dim i As Integer, j As Integer, cpt As Integer, sens As Integer

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        '--- récupération de la clé
        If cle = "" Then Return ""

        '------ date de demande
        If dateDemande Is Nothing Then
            inDate = Date.Today
        Else
            inDate = CType(dateDemande, Date)
        End If
        If Nom_appli_dest = "" Then Nom_appli_dest = UCase(NOM_APPLI)
        ' Unless the name is one fixed value, character i of the name adds 10^(i-1) times its code
        ' Mod 10 to the key. For "AB", A (65) adds 5 and B (66) adds 60.
        If Nom_appli_dest <> "CALTALIN" Then
            For i = 1 To Len(Nom_appli_dest)
                cle = CDbl(cle) + 10 ^ (i - 1) * (Asc(Mid(Nom_appli_dest, i, 1)) Mod 10)
            Next
        End If
        ' The key becomes digits of its natural logarithm. For a key of 1000, Log gives
        ' "6.90775527898214"; reading from the fifth character for the key's four-character length
        ' gives "7755".
        cle = Mid(Trim(Math.Log(Val(cle))), 5, Len(cle))
        '--- permute la cle
        cpt = 1
        sens = 1
        j = 0
        ' j bounces between 1 and 8, so the key is cut into rows of eight characters. Rows read
        ' while j climbs are appended and rows read while it falls are prepended, which reverses
        ' every second row. CleCouple(0) stays unused, and cpt ends as the row count.
        For i = 1 To Len(cle)
            j += sens
            If j > 8 Then
                j = 8
                sens = -1
                cpt += 1
            End If
            If j < 1 Then
                j = 1
                sens = 1
                cpt += 1
            End If
            ReDim Preserve CleCouple(cpt)
            If sens > 0 Then
                CleCouple(cpt) &= Mid(cle, i, 1)
            Else
                CleCouple(cpt) = Mid(cle, i, 1) & CleCouple(cpt)
            End If
        Next i

        '--- calcule le commencement de l'année
        date_magik = inDate.ToOADate - 59 - Bissextile(Year(inDate))
        If Weekday(inDate) = 1 Or Weekday(inDate) = 7 Then
            date_magik -= 1
        End If
        '--- récupère l'année
        date_magik = CSng(Val(Format$(Date.FromOADate(date_magik), "yyyy")))
        ' A year before 2006 returns the stored MOT_DE_PASSE unchanged, unless onPasse forces the
        ' computation.
        If date_magik < 2006 And onPasse = False Then Return MOT_DE_PASSE
        cpt += 1
        ReDim Preserve CleCouple(cpt)

        ' The year adds one last row: the text of its logarithm from the third character onward,
        ' past the leading digit and decimal point, capped at eight characters.
        CleCouple(cpt) = Mid(Trim(Str(Math.Log(date_magik))), 3, 8)
        ' Column i sums, over every row that has an i-th character, that character's code plus i
        ' plus the row number. Shorter rows are skipped, not padded.
        For i = 1 To 8
            pass(i) = 0
            For j = 1 To cpt
                If i <= Len(CleCouple(j)) Then
                    pass(i) = pass(i) + Asc(Mid(CleCouple(j), i, 1)) + i + j
                End If
            Next j
        Next i

        ' Folding into 65 to 90 turns each column into an uppercase letter. A total of 100 gives
        ' 100 Mod 26 = 22, and 22 + 65 = 87, which is "W".
        For i = 1 To 8
            pass(i) = pass(i) Mod 26 + 65
        Next i
        '--- génère le mot de passe
        s = ""
        For i = 1 To 8
            s &= Chr(pass(i))
        Next i
        Return s
    End Function

    ''' <summary>
    ''' Explains why a password is needed and shows the code from RenvoieNoSerieDd, then lets the
    ''' user type a password. A non-empty entry goes into MOT_DE_PASSE and into the SECURITE/PWD
    ''' entry of NOM_FICHIER_INI.
    ''' </summary>
    Public Sub ProposeCle()
        Dim retMsg As MsgBoxResult
        Dim newCle As String
        Dim oldCle As String
        Dim lenOldCle As Integer
        Dim sysRet As Integer
        Dim eronne As Boolean
        Dim section As String
        Dim variable As String
        Dim defaultvar As String

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' A value above 1 selects the expiry text; any other value selects the missing-or-wrong
        ' text.
        If Cause_password_errone > 1 Then
            MsgBox(TradSansBase("Votre mot de passe a expiré.") & vbCr & vbCr & TradSansBase("Vous devez contacter votre responsable client") & vbCr & TradSansBase("et indiquer le code suivant : ") & " " & RenvoieNoSerieDd(), MsgBoxStyle.OkOnly, Nothing)
        Else
            MsgBox(TradSansBase("Vous n'avez pas de mot de passe ou il est incorrect.") & vbCr & vbCr & TradSansBase("Vous devez contacter votre responsable client") & vbCr & TradSansBase("et indiquer le code suivant : ") & RenvoieNoSerieDd(), MsgBoxStyle.OkOnly, Nothing)
        End If

        retMsg = MsgBox(TradSansBase("Avez-vous le bon mot de passe ?"), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE)
        If retMsg = MsgBoxResult.Yes Then
            MOT_DE_PASSE = InputBox(TradSansBase("Veuillez saisir le mot de passe en respectant les minuscules/majuscules :"))
            ' An empty answer, which is also what a cancelled InputBox returns, writes nothing,
            ' although MOT_DE_PASSE has already been overwritten.
            If MOT_DE_PASSE <> "" Then
                '--- ecrire le mot de passe
                section = "SECURITE"
                variable = "PWD"
                sysRet = WritePrivateProfileString(section, variable, MOT_DE_PASSE, NOM_FICHIER_INI)
                '--- verifie qu'il est bien écrit
                eronne = False
                newCle = Space(255)
                section = "SECURITE"
                variable = "PWD"
                defaultvar = ""
                lenOldCle = GetPrivateProfileString(section, variable, defaultvar, newCle, 255, NOM_FICHIER_INI)
                If lenOldCle = 0 Then
                    eronne = True
                    EcritLog("PWD : Longueur = 0")
                Else
                    oldCle = Left$(newCle, lenOldCle)
                    If oldCle <> MOT_DE_PASSE Then
                        EcritLog("PWD : mot de passe relu différent du mot de passe saisi")
                        eronne = True
                    End If
                End If
                If eronne = False Then
                    MsgBox(TradSansBase("Relancez l'application pour valider le mot de passe !"), MsgBoxStyle.OkOnly, Nothing)
                Else
                    MsgBox(TradSansBase("Impossible d'écrire le mot de passe dans Caltalin.ini, voyez l'informatique car l'installation est incorrecte !"), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' XORs each character code with the matching character of a fixed key, repeated cyclically as
    ''' j wraps to 1. XOR undoes itself, so running the result through Krypt again restores the
    ''' text, as long as Chr maps the codes back unchanged. Empty input gives "".
    ''' </summary>
    Function Krypt(ByVal texte As String) As String
        Dim I As Integer, j As Integer, s As String
        Dim char_med As String

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        s = "CYNOBEX" ' clé de cryptage
        Krypt = "" ' valeur renvoyée par la fonction
        j = 0
        For I = 1 To Len(texte) ' cryptage de chaque caractère
            j += 1
            If j > Len(s) Then j = 1
            char_med = Chr(Asc(Mid(texte, I, 1)) Xor Asc(Mid(s, j, 1)))
            Krypt += char_med
        Next I
    End Function

    ''' <summary>
    ''' Derives a 256-bit key from the fixed passphrase and salt with PasswordDeriveBytes (SHA1, two
    ''' iterations). It then encrypts the UTF-8 bytes with Rijndael in CBC mode using the fixed
    ''' vector and returns Base64. The vector string must give exactly 16 ASCII bytes to fit the
    ''' 128-bit block. Each constant must match Decrypt.
    ''' </summary>
    Public Function Encrypt(ByVal plainText As String) As String
        Dim passPhrase As String = "<PASSPHRASE>"
        Dim saltValue As String = "<SALT_VALUE>"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "<IV-16-BYTES-XX>"
        Dim keySize As Integer = 256

        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)
        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        Dim msEncrypt As New MemoryStream()
        Dim csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
        csEncrypt.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' FlushFinalBlock writes the padded last block; reading msEncrypt before it would lose the
        ' tail.
        csEncrypt.FlushFinalBlock()
        Dim cipherTextBytes As Byte() = msEncrypt.ToArray()
        msEncrypt.Close()
        csEncrypt.Close()
        Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
        Return cipherText
    End Function

    ''' <summary>
    ''' Reverses Encrypt with the same constants. Input that is not valid Base64 throws
    ''' FormatException, and data made with other constants normally fails with a
    ''' CryptographicException.
    ''' </summary>
    Public Function Decrypt(ByVal cipherText As String) As String
        Dim passPhrase As String = "<PASSPHRASE>"
        Dim saltValue As String = "<SALT_VALUE>"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "<IV-16-BYTES-XX>"
        Dim keySize As Integer = 256

        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)
        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)
        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim msDecrypt As New MemoryStream(cipherTextBytes)
        Dim csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
        ' Padding only adds bytes, so the ciphertext length bounds the plaintext.
        ' decryptedByteCount trims the unused tail before UTF-8 decoding.
        Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
        Dim decryptedByteCount As Integer = csDecrypt.Read(plainTextBytes, 0, plainTextBytes.Length)
        msDecrypt.Close()
        csDecrypt.Close()
        Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Return plainText
    End Function

    ''' <summary>
    ''' Mixes a machine identifier with the lower-cased Windows user name to produce one decimal
    ''' digit per identifier character.
    ''' </summary>
    Function RenvoieNoSerieDd() As String
        Dim disque As String, serie As Long, typeSys As String = ""
        Dim numSerie As String, Longueur As Integer
        Dim PID As String, user As String
        Dim I As Integer, caract As Integer

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        user = General.RenvoieUserName.ToLower

        disque = "C:\"
        longueur = 0
        GetVolumeInformation(disque, typeSys, 0, serie, longueur, longueur, "", 0)

        numSerie = Trim(Str(serie))
        ' With a zero serial, several registry values are concatenated and nine characters are
        ' sampled: the first, those at 1/7, 2/7, 3/7, 1/2, 4/7, 5/7 and 6/7 of the length, and the
        ' last. For 70 characters these are positions 1, 10, 20, 30, 35, 40, 50, 60 and 70. Eight
        ' characters or fewer fall back to a fixed string.
        If serie = 0 Then
            PID = General.LitValeurRegistre(&H80000002, "Software\Microsoft\Windows NT\CurrentVersion", "ProductID")
            PID = PID & General.LitValeurRegistre(&H80000002, "System\CurrentControlSet\Control\ComputerName\ActiveComputerName", "ComputerName")
            PID = PID & General.LitValeurRegistre(&H80000002, "Software\Microsoft\Windows NT\CurrentVersion", "ProductName")
            PID = PID & General.LitValeurRegistre(&H80000002, "Software\Microsoft\Windows NT\CurrentVersion", "RegisteredOrganization")
            PID = PID & General.LitValeurRegistre(&H80000002, "Software\Microsoft\Windows NT\CurrentVersion", "RegisteredOwner")
            PID = PID & General.LitValeurRegistre(&H80000002, "Software\Microsoft\Windows NT\CurrentVersion", "VersionNumber")
            If Len(PID) > 8 Then
                numSerie = Left$(PID, 1) + Mid(PID, Len(PID) / 7, 1)
                numSerie = numSerie + Mid(PID, (Len(PID) * 2) / 7, 1) + Mid(PID, (Len(PID) * 3) / 7, 1)
                numSerie = numSerie + Mid(PID, Len(PID) / 2, 1) + Mid(PID, (Len(PID) * 4) / 7, 1)
                numSerie = numSerie + Mid(PID, (Len(PID) * 5) / 7, 1) + Mid(PID, (Len(PID) * 6) / 7, 1)
                numSerie = numSerie + Right(PID, 1)
                PID = UCase(numSerie)
            Else
                PID = "12345678"
            End If
        Else
            PID = numSerie
        End If
        EcritLog("Retour NumSerie : " & PID)
        ' The fallback name also keeps the doubling loop below from running forever on an empty
        ' string.
        If user = "" Then
            user = "LCYNOBEXL"
            EcritLog("Problème pour récupérer le user, je mets 'LCYNOBEXL'")
        End If

        While Len(user) < Len(PID)
            user = user + user
        End While

        numSerie = ""
        ' Each digit is (identifier code Xor user code) Mod 10, written as an ASCII digit. For
        ' example, "1" (49) against "a" (97) gives 80, hence "0".
        For I = 1 To Len(PID)
            caract = Asc(Mid(PID, I, 1)) Xor Asc(Mid(user, I, 1))
            caract = 48 + caract Mod 10
            numSerie += Chr(caract)
        Next I

        EcritLog("RenvoieNoSerieDd = " & numSerie)
        RenvoieNoSerieDd = numSerie
    End Function

    ''' <summary>
    ''' Uses the same digit mapping as RenvoieNoSerieDd, but applies it to login against a fixed
    ''' repeated string. An empty login yields "".
    ''' </summary>
    Function RenvoieNomSeriePWD(ByVal login As String) As String
        Dim I As Integer, caract As Integer
        Dim numSerie As String

        Dim s As String
        s = "LCYNOBEXL"

        While Len(s) < Len(login)
            s += s
        End While
        numSerie = ""
        For I = 1 To Len(login)
            caract = Asc(Mid(login, I, 1)) Xor Asc(Mid(s, I, 1))
            caract = 48 + caract Mod 10
            numSerie = numSerie & Chr(caract)
        Next I
        EcritLog("RenvoieNomSeriePWD = " & numSerie)
        RenvoieNomSeriePWD = numSerie
    End Function

    ''' <summary>
    ''' Returns the same constant date on every call.
    ''' </summary>
    Public Function RenvoieDatePwdTechnicienFige() As Date
        Dim s As New System.DateTime(2020, 10, 1)
        Return s
    End Function

    ''' <summary>
    ''' A Gregorian leap-year test that returns 1 or 0, which CreePassword subtracts directly: 2000
    ''' gives 1 and 1900 gives 0. With no As clause, the result is typed Object.
    ''' </summary>
    Private Function Bissextile(ByVal annee As Integer)
        Dim s As Object

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If (annee Mod 4 = 0 And annee Mod 100 <> 0) Or annee Mod 400 = 0 Then
            s = 1
        Else
            s = 0
        End If
        Bissextile = s
    End Function

    ''' <summary>
    ''' Stores today's date as a short-date string, in the current culture's format, under the given
    ''' registry value. A failed write is logged and passed to ErrorMessage with a fresh exception.
    ''' </summary>
    Public Sub EnregistreDateProtectionSdifeed()
        Dim cle_registre As String

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        cle_registre = "Software\Microsoft\Windows\CurrentVersion\WallobeeS2"
        If Not EcritValeurRegistre(-2147483647, cle_registre, "WallobeeW", DateTime.Now.ToShortDateString()) Then
            EcritLog("Impossible d'écrire le statut mot de passe dans la base de registre !")
            Call ErrorMessage(New Exception(), System.Reflection.MethodInfo.GetCurrentMethod)
        End If
    End Sub

End Module
