' Abstracts user dialogs: showing a message, asking a question with MsgBox buttons, and presetting
' a default answer.
Namespace Services.Messenger
    Public Interface IMessenger
        Sub AfficherMessage(Prompt As String, Optional Title As Object = Nothing)
        Function Demander(Prompt As String, Buttons As MsgBoxStyle, Optional Title As Object = Nothing) As MsgBoxResult
        Sub SetReponseParDefaut(reponse As MsgBoxResult)
    End Interface
End Namespace
