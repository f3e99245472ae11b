' Thirteen integer-backed message keys numbered 0 to 12 in declaration order; inserting one shifts
' every later value.
Namespace Services
Public Enum Message As Integer
    updateError
    updateAvailable
    actualVersion
    userVersion
    installation
    installationCompleted
    runError
    applicationDuplication
    downloadProcessing
    downloadCompleted
    downloadPrepequistes
    errorSqlInstall
    errorSqlDownload
End Enum
End Namespace
