Imports AssistantInstallation.Model.Prerequisites
Imports AssistantInstallation.Services

''' <summary>
''' Started after setup is committed: installs SQL Server Compact from the files in GetRepTemp when
''' the machine lacks it, and reports the outcome.
''' </summary>
Module ModuleAssistant
    Sub Main()
        Dim prerequisite As IPrerequisite
        If Environment.Is64BitOperatingSystem Then
            prerequisite = New Sql64CompactPrerequisite
        Else
            prerequisite = New Sql32CompactPrerequisite
        End If
        If Not prerequisite.CheckIfInstalled() Then
            If prerequisite.InstallPrerequisite() Then
                MsgBox(MessagesManager.GetMessage(Message.installationCompleted))
            Else
                MsgBox(MessagesManager.GetMessage(Message.errorSqlInstall))
            End If
        End If
    End Sub
End Module
