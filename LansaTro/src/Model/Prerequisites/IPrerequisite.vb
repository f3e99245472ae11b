' Implementers check for installation, install, return download names as a string array and report
' success as Boolean.
Namespace Model.Prerequisites
Public Interface IPrerequisite

    Function CheckIfInstalled() As Boolean

    Function InstallPrerequisite() As Boolean

    Function GetDownloadName() As String()
End Interface
End Namespace
