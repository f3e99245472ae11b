''' <summary>
''' Shows an unlock dialog with a time-derived key; entering the password that CreePassword gives
''' for that key records the protection date and ends the program for a restart, while closing or
''' unloading the dialog ends it with a refusal message.
''' </summary>
Public Class DateSandifeed
    Private ParentPage As Object
    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Ajoutez du code d'initialisation après l'appel à InitializeComponent().
        TraduireForm(Me)
        Me.ucBandeauButtons.InitValiderFermer()
        ' The key is the first 8 characters of the integer part of log(OA date) × 12345678, so it
        ' changes with the current time; Trim removes the leading space that Str adds to positive
        ' numbers.
        Me.txtCle.Text = Left(Trim(Str(Int(Math.Log(Now.ToOADate) * 12345678))), 8)
    End Sub
    Public Sub Init(ByVal pageAppelante As Object)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.ParentPage = pageAppelante
    End Sub

    Private Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A wrong password does nothing, so the dialog stays open for another try.
        If CreePassword(txtCle.Text, Nothing, False, "") = txtPwd.Text Then
            ' The date must be saved before End, which stops the process at once.
            EnregistreDateProtectionSdifeed()
            MsgBox(NOM_APPLI_AFFICHAGE & Traduire(" est débloqué, relancez-le !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End
        End If
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        MsgBox(Traduire("Impossible de lancer " & NOM_APPLI, False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End
    End Sub

    Private Sub DateSandifeedUnloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Unloading the dialog counts as a refusal and ends the program the same way as Fermer.
        BtnFermerClick(Me, New System.Windows.RoutedEventArgs)
    End Sub

End Class
