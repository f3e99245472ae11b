' Handles the 32-bit runtime prerequisite. It checks for the runtime by reading a version value
' from the registry keys that RegistreManager lists. If the runtime is missing, it runs the
' downloaded setup from the temporary folder that FileManager names. Success is decided by
' repeating the registry check after the setup exits.
Imports AssistantInstallation.Model.Prerequisites
Imports AssistantInstallation.Services

Namespace Model.Prerequisites
    Public Class Sql32CompactPrerequisite
        Implements IPrerequisite

        Public Function CheckIfInstalled() As Boolean Implements IPrerequisite.CheckIfInstalled
            If IsV35Installed() Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function GetDownloadName() As String() Implements IPrerequisite.GetDownloadName
            Return {FileManager.GetDownloadName32()}
        End Function

        Public Function InstallPrerequisite() As Boolean Implements IPrerequisite.InstallPrerequisite
            ' Blocks until the setup exits. No existence check is made, so the file must already
            ' be under GetRepTemp, or Process.Start throws.
            Dim process As Process = Process.Start(FileManager.GetRepTemp() & GetDownloadName()(0))
            process.WaitForExit()
            process.Close()

            If CheckIfInstalled() Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True as soon as any listed key holds exactly the expected version string. Any
        ''' other version, or a missing value, counts as not installed.
        ''' </summary>
        Private Shared Function IsV35Installed() As Boolean
            Dim value As String
            Dim propertyName As String = "DesktopRuntimeVersion"
            For Each path In RegistreManager.GetSqlCe32Path()
                value = RegistreManager.ReadRegistreValue(&H80000002, path, propertyName)
                If value = "3.5.8080.0" Then
                    Return True
                End If
            Next
            Return False

        End Function
    End Class
End Namespace
