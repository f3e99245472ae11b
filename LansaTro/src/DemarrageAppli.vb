''' <summary>
''' Gestion de l'appli
''' </summary>
''' <remarks>
''' </remarks>
Public Class DemarrageAppli


    ''' <summary>
    ''' Has no body, so calling it changes no state.
    ''' </summary>
    Sub InitAppli()

    End Sub

End Class
