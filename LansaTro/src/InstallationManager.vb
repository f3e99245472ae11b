Imports System.Data.SqlServerCe
Imports System.Reflection
Imports System.Threading
Imports Ionic.Zip
Public Class InstallationManager

#Region "Environnement (vérif MAJ, mutex)"
    Public Sub VerifierMAJAppli()
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' The single-copy check runs first, so a second copy exits before the updater is started.
        ValiderMutex()
        Try
            Dim ThisAssembly As System.Reflection.Assembly
            ThisAssembly = System.Reflection.Assembly.GetExecutingAssembly
            ' A path containing BIN\DEBUG or BIN\RELEASE marks a development build; UCase makes
            ' the match case-insensitive.
            DEVELOPPEUR = InStr(UCase(ThisAssembly.Location), "BIN\DEBUG") <> 0 Or InStr(UCase(ThisAssembly.Location), "BIN\RELEASE")
            If DEVELOPPEUR = 0 Then
                Dim monApplicationLauncher As New Model.Launch.ApplicationLauncher()
                monApplicationLauncher.RunApplication()
                ' When MAJAInstaller is set after the launcher runs, the process ends here instead
                ' of continuing startup.
                If MAJAInstaller Then End
            End If
        Catch
        End Try
    End Sub

    Public Sub ValiderMutex()
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        'si mutex déjà crée on termine le programme
        Dim createNew As Boolean
        If ConfigApplication.Instance.Icownic Then
            If RenvoieNomAsseblyLower().Contains("test") Then
                _mMutex = New Mutex(True, "IcownicTest", createNew)
            Else
                _mMutex = New Mutex(True, "Icownic", createNew)
            End If
        Else
            If RenvoieNomAsseblyLower().Contains("test") Then
                _mMutex = New Mutex(True, "SandeasyTest", createNew)
            Else
                _mMutex = New Mutex(True, "Sandeasy", createNew)
            End If
        End If

        ' createNew is False when another process already holds a mutex of this name. Each product
        ' has its own name, as do test assemblies, so only a second copy of the same one is
        ' refused.
        If Not createNew Then
            MsgBox(TradSansBase("Vous ne pouvez entrer dans le programme, il est probablement déjà lancé !"))
            End
            Exit Sub
        End If

        Try
            ' Make sure the Mutex does not become eligible for garbage collection before the application ends.
            GC.KeepAlive(_mMutex)
            langueISO = System.Globalization.CultureInfo.CurrentUICulture.ThreeLetterISOLanguageName
            ChangerCultureInfo()
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            End
        End Try
    End Sub
#End Region


    Private langueISO As String

    ''' <summary>True while an update archive still waits on the desktop to be installed.</summary>
    Private ReadOnly Property MAJAInstaller As Boolean
        Get
            Return New Model.Application.VersionController(Services.ApplicationType.Caltalin).IsLocalUpdateAvailable()
        End Get
    End Property

    ''' <summary>
    ''' The running assembly's name in lower case, e.g. to tell a test build by its name.
    ''' </summary>
    Private Function RenvoieNomAsseblyLower() As String
        Return Assembly.GetExecutingAssembly().GetName().Name.ToLower()
    End Function

End Class
