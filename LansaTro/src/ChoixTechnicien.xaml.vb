''' <summary>
''' Asks which of the base's parameter rows (technician, region, country) to work with when there
''' are several and none is for a single user. The choice is left in CODE_TECHNICIEN_BASE,
''' CODE_REGION_BASE and CODE_PAYS_BASE, which the callers read once the window is closed.
''' </summary>
Public Class ChoixTechnicien

    Public Sub New()
        InitializeComponent()
        ucBandeauButtons.InitValiderFermer()
        TraduireForm(Me)
        lstParam.ItemsSource = (From par In db.Param Select par).ToList
        lstParam.SelectedIndex = 0
    End Sub

    Private Sub ucBandeauButtons_BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        Dim choix As Param = TryCast(lstParam.SelectedItem, Param)
        If IsNothing(choix) Then
            MsgBox(TraitementChaines.Traduire("Choisissez un technicien !"))
            Exit Sub
        End If
        CODE_TECHNICIEN_BASE = choix.Code_technicien
        CODE_REGION_BASE = choix.Code_region
        CODE_PAYS_BASE = choix.Code_pays
        Window.GetWindow(Me).Close()
    End Sub

    ''' <summary>Closing keeps the codes already set.</summary>
    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Window.GetWindow(Me).Close()
    End Sub
End Class
