Imports LansaTro.Entities.Application
Imports LansaTro.Services

Namespace Model.Application
    ''' <summary>
    ''' Compares the installed version of an application (its file version) with the one the
    ''' update server offers, and tells whether it is installed or has an update on the desktop.
    ''' </summary>
    Public Class VersionController
        Private ReadOnly _type As ApplicationType
        Private ReadOnly _serveur As ServerApplication
        Private _versionServeur As Entities.Application.Version

        Public Sub New(ByVal type As ApplicationType)
            _type = type
            _serveur = New ServerApplication(type)
        End Sub

        Public Function IsApplicationInstalled() As Boolean
            Return IO.File.Exists(FileManager.GetApplicationFile(_type))
        End Function

        Public Function IsLocalUpdateAvailable() As Boolean
            Return IO.File.Exists(FileManager.GetLocalUpdateName(_type))
        End Function

        ''' <summary>True only when the server's version is newer than the installed one.</summary>
        Public Function IsUpdateAvailable() As Boolean
            Return GetServerVersion() > GetUserVersion()
        End Function

        ''' <summary>Whether the server holds the application's setup archive.</summary>
        Public Function IsCaltalinAvailable() As Boolean
            Return _serveur.IsSetupAvailable()
        End Function

        Public Function PrintServerVersion() As String
            Return GetServerVersion().PrintVersion()
        End Function

        Public Function PrintUserVersion() As String
            Return GetUserVersion().PrintVersion()
        End Function

        ''' <summary>Read from the server once per controller.</summary>
        Private Function GetServerVersion() As Entities.Application.Version
            If IsNothing(_versionServeur) Then _versionServeur = _serveur.GetVersion()
            Return _versionServeur
        End Function

        Private Function GetUserVersion() As Entities.Application.Version
            Dim fichier As String = FileManager.GetApplicationFile(_type)
            If Not IO.File.Exists(fichier) Then Return New Entities.Application.Version("")
            Return New Entities.Application.Version(Diagnostics.FileVersionInfo.GetVersionInfo(fichier).FileVersion & "")
        End Function
    End Class
End Namespace
