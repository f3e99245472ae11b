Imports LansaTro.Services

Namespace Model.Installation
    Public Class Installator
        ''' <summary>
        ''' Hands control to an external rename program and stops this application, so the two never
        ''' run at once.
        ''' </summary>
        Public Shared Sub InstallApplication()
            EcritLog("J'installe l'application")

            ' The fixed executable name is tried first; the name from FileManager is used only
            ' when that file is absent.
            If System.IO.File.Exists(FileManager.GetApplicationPath() & "/RenommerApplication/RenommerApplicationCaltalin.exe") Then
                System.Diagnostics.Process.Start(FileManager.GetApplicationPath() & "/RenommerApplication/RenommerApplicationCaltalin.exe")
                End
            Else
                If System.IO.File.Exists(FileManager.GetApplicationPath() & "/RenommerApplication/" & FileManager.GetApplicationRenameFileName()) Then
                    System.Diagnostics.Process.Start(FileManager.GetApplicationPath() & "/RenommerApplication/" & FileManager.GetApplicationRenameFileName())
                    End
                Else
                    ' When neither executable exists the failure is only logged and the caller
                    ' carries on.
                    EcritLog("Le fichier 'caltalinrenommer.exe' n'est pas trouve")
                End If
            End If

        End Sub

        ''' <summary>
        ''' Reports whether the Caltalin application file exists at the path FileManager gives for
        ''' it.
        ''' </summary>
        Private Shared Function CheckApplication() As Boolean
            Dim applicationFilePath = FileManager.GetApplicationFile(ApplicationType.Caltalin)

            Return System.IO.File.Exists(applicationFilePath)

        End Function

    End Class
End Namespace
