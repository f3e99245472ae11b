' Defines the contract every prerequisite follows: detect it, install it, and name its download
' files.
Namespace Model.Prerequisites
    Public Interface IPrerequisite
        Function CheckIfInstalled() As Boolean
        Function InstallPrerequisite() As Boolean
        Function GetDownloadName() As String()
    End Interface
End Namespace
