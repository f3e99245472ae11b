' Handles the prerequisite on 64-bit Windows, where both the 32-bit and the 64-bit runtimes must
' be present. Both checks read the same keys from RegistreManager but use different value names.
' GetDownloadName and InstallPrerequisite follow the same order: the 32-bit package first when it
' is missing, then the 64-bit one. Each package runs from the FileManager temporary folder only if
' its file is there.
Imports System.IO
Imports AssistantInstallation.Services
Imports AssistantInstallation.Model.Prerequisites

Namespace Model.Prerequisites
    Public Class Sql64CompactPrerequisite
        Implements IPrerequisite

        Public Function CheckIfInstalled() As Boolean Implements IPrerequisite.CheckIfInstalled
            If IsWindows64Sql32BitsInstalled() And IsWindows64Sql64BitsInstalled() Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Lists what a caller must fetch: both packages when the 32-bit runtime is missing,
        ''' otherwise only the 64-bit one.
        ''' </summary>
        Public Function GetDownloadName() As String() Implements IPrerequisite.GetDownloadName
            If Not IsWindows64Sql32BitsInstalled() Then
                Return {FileManager.GetDownloadName32(), FileManager.GetDownloadName64()}
            Else
                Return {FileManager.GetDownloadName64()}

            End If
        End Function

        Public Function InstallPrerequisite() As Boolean Implements IPrerequisite.InstallPrerequisite
            Try
                Dim process As Process
                If Not IsWindows64Sql32BitsInstalled() Then
                    If File.Exists(FileManager.GetRepTemp() & FileManager.GetDownloadName32()) Then
                        process = Process.Start(FileManager.GetRepTemp() & FileManager.GetDownloadName32())
                        process.WaitForExit()
                        process.Close()
                    End If
                End If

                ' The 32-bit check runs again after its setup, so the 64-bit package starts only
                ' once the 32-bit runtime is present. If that setup failed, the 64-bit step is
                ' skipped and the final check returns False.
                If IsWindows64Sql32BitsInstalled() Then
                    If File.Exists(FileManager.GetRepTemp() & FileManager.GetDownloadName64()) Then
                        process = Process.Start(FileManager.GetRepTemp() & FileManager.GetDownloadName64())
                        process.WaitForExit()
                        process.Close()
                    End If
                End If

            Catch ex As Exception
                ' Errors from starting a setup are shown to the user rather than thrown, and the
                ' result is still decided by the registry check below.
                MsgBox(ex.Message)
            End Try


            If CheckIfInstalled() Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Shared Function IsWindows64Sql32BitsInstalled() As Boolean
            Dim value As String
            Dim propertyName As String = "DesktopRuntimeVersion"
            For Each path In RegistreManager.GetSqlCe64Path()
                value = RegistreManager.ReadRegistreValue(&H80000002, path, propertyName)
                If value = "3.5.8080.0" Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Reads the _x64 value name under the same keys as the 32-bit check, so the two results
        ''' can differ for the same key.
        ''' </summary>
        Private Shared Function IsWindows64Sql64BitsInstalled() As Boolean
            Dim value As String
            Dim propertyName As String = "DesktopRuntimeVersion_x64"
            For Each path In RegistreManager.GetSqlCe64Path()
                value = RegistreManager.ReadRegistreValue(&H80000002, path, propertyName)
                If value = "3.5.8080.0" Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class
End Namespace
