' Stands in for the user without any dialog: prompts go to the application log. Demander returns
' the answer set by SetReponseParDefaut, which is Ok until changed, whatever buttons are asked
' for.
Namespace Services.Messenger
    Public Class MessengerTest
        Implements IMessenger

        Private _reponse As MsgBoxResult = MsgBoxResult.Ok
        Public Sub New()

        End Sub

        Public Sub AfficherMessage(Prompt As String, Optional ByVal Title As Object = Nothing) Implements IMessenger.AfficherMessage
            GestionApplication.EcritLog(Prompt)
        End Sub

        Public Sub SetReponseParDefaut(reponse As MsgBoxResult) Implements IMessenger.SetReponseParDefaut
            _reponse = reponse
        End Sub

        Function Demander(Prompt As String, Buttons As MsgBoxStyle, Optional ByVal Title As Object = Nothing) As MsgBoxResult Implements IMessenger.Demander
            GestionApplication.EcritLog(Prompt)
            Return _reponse
        End Function
    End Class
End Namespace
