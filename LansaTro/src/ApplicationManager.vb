Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports LansaTro.Services

Public Class ApplicationManager

    ''' <summary>
    ''' Retourne vrai si c'est la version TEST
    ''' </summary>
    Public Shared Function IsTestVersion() As Boolean
        Return VERSION_TEST
    End Function

    ''' <summary>
    ''' Change l'icone d'une application
    ''' </summary>
    ''' <param name="sender">Fenetre à modifier</param>
    Public Shared Sub ChangerIconeApplication(sender As Object)
        Dim applicationPath As String = FileManager.GetApplicationPath()
        Dim applicationName As String = GetApplicationName()

        ' Dir returns an empty string when the file is missing, so the brand's own icon is
        ' preferred when it exists.
        If (Dir(applicationPath & "/Images/" + applicationName & "/icon.ico", vbNormal) <> "") Then
            sender.Icon = LoadImageFromFile((applicationPath + "/Images/" & applicationName & "/icon.ico"))
        Else
            ' These three names keep the window's current icon when their own icon is missing;
            ' any other name falls back to the caltalin icon.
            If (applicationName <> "caltalin" And applicationName <> "quabelor" And applicationName <> "syvatro") Then
                sender.Icon = LoadImageFromFile((applicationPath + "/Images/caltalin/icon.ico"))
            End If
        End If
    End Sub

    Public Shared Function LoadImageFromFile(path As String) As BitmapImage

        Dim gestionBackground As Boolean = False

        ' A missing file yields Nothing, so a caller that assigns the result as an Icon gets
        ' no image.
        If Not IO.File.Exists(path) Then Return Nothing

        Dim img As Image = New Image()
        Dim bitmap As BitmapImage = New BitmapImage()
        bitmap.BeginInit()
        ' gestionBackground is always False here, so OnLoad always applies: the file is read
        ' during EndInit and is not kept open afterwards.
        If Not gestionBackground Then bitmap.CacheOption = BitmapCacheOption.OnLoad
        bitmap.UriSource = New Uri(path, UriKind.RelativeOrAbsolute)
        bitmap.EndInit()
        img.Stretch = Stretch.Fill
        Return bitmap
    End Function

    Public Shared Function GetApplicationName() As String
        Dim registryKey As String = "TalrolinName"

        ' Test builds read a separate registry value, "TalrolinNameTest".
        If (VERSION_TEST) Then
            registryKey += "Test"
        End If

        ' The Lornenia setting wins over whatever the registry holds.
        If ConfigApplication.Instance.Lornenia = True Then
            Return "lornenia"
        End If

        ' &H80000001 is the HKEY_CURRENT_USER root, so the brand is read per user.
        Dim applicationName As String = RegistreManager.ReadRegistreValue(&H80000001, RegistreManager.GetSandifeedPath(), registryKey)

        ' The comparison ignores case, but Case Else returns the registry value with its
        ' original casing. An empty or missing value maps to "caltalin".
        Select Case LCase(applicationName)
            Case "", "syvovel", "minenix", "cynobex", "caltalin", "lornenia"
                Return "caltalin"
            Case "syvatro", "quabelor"
                Return "quabelor"
            Case Else
                Return applicationName
        End Select
    End Function

    ''' <summary>
    ''' Retourne le nom du processus 
    ''' </summary>
    Public Shared Function GetMainApplicationProcessName()
        Dim processName As String = "Caltalin"
        ' Gives "CaltalinTest" in test versions.
        If (IsTestVersion()) Then
            processName += "Test"
        End If

        Return processName
    End Function

    ''' <summary>
    ''' Affiche le message en mode debug
    ''' </summary>
    ''' <param name="message"></param>
    Public Shared Sub Log(message As String)
        If (IsDebug) Then
            MsgBox(message)
        End If
    End Sub

    ''' <summary>
    ''' Lance caltalin
    ''' </summary>
    Public Shared Sub RunCaltalin()
        ' Starts the renamed file only when the normal executable is absent. If both files are
        ' missing, nothing is started.
        If (Not IO.File.Exists(FileManager.GetApplicationFileName(ApplicationType.Caltalin))) Then
            If (IO.File.Exists(FileManager.GetApplicationRenameFileName())) Then
                Process.Start(FileManager.GetApplicationRenameFileName())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Affiche l'erreur lors de l'éxécution de caltalin
    ''' </summary>
    Public Shared Sub RunError()
        ' End terminates the whole process right after the message is closed.
        MsgBox(MessagesManager.GetMessage(Message.runError))
        End
    End Sub

    Public Shared Function IsSetupExists(ByVal type As ApplicationType) As Boolean
        Dim nomFichierApp As String = FileManager.GetRepTemp + FileManager.GetServerArchiveFileName(type)
        EcritLog("Cherche le setup " + nomFichierApp)
        Dim appExists As Boolean = IO.File.Exists(nomFichierApp)
        If (appExists) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Retourne si c'est le mode d'éxécution
    ''' </summary>
    Public Shared Function IsDebug() As Boolean
        ' Command() holds the raw arguments. Any argument containing DEBUG in any case counts,
        ' such as "/debug".
        Dim option_start As String = UCase(Command())

        If (option_start <> "") Then
            If (option_start.Contains("DEBUG")) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Retourne si la solution est en mode developpeur (Caltalin Developer)
    ''' </summary>
    Public Shared Function IsDeveloperMode() As Boolean
        Dim applicationPath As String = FileManager.GetApplicationPath()
        ' True when running from a build output folder such as bin\Debug or bin\Release.
        Return InStr(UCase(applicationPath), "BIN\DEBUG") <> 0 Or InStr(UCase(applicationPath), "BIN\RELEASE")
    End Function
End Class
