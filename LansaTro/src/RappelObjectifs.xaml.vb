''' <summary>
''' Reminder of the production objectives the ration is calculated for (milk, contents, weight,
''' gain), taken from its production criteria; objectives at 0 are left out.
''' </summary>
Public Class RappelObjectifs

    Public Sub New()
        InitializeComponent()
        lblTitre.Text = TraitementChaines.Traduire("Rappel des objectifs", False, False, "")
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim criteres = ration.CriteresViewModel.criteresProduction
        Dim lignes As New List(Of KeyValuePair(Of String, String))
        Dim ajoute = Sub(nom As String, valeur As Single, unite As String)
                         If valeur <> 0 Then lignes.Add(New KeyValuePair(Of String, String)(TraitementChaines.Traduire(nom, False, False, ""), Format(valeur, "##0.#") & " " & unite))
                     End Sub
        ajoute("Production laitière", criteres.PL, "kg")
        ajoute("TB", criteres.TB, "g/kg")
        ajoute("TP", criteres.TP, "g/kg")
        ajoute("Poids vif", criteres.PV, "kg")
        ajoute("GMQ", criteres.GMQ, "g/j")
        lstObjectifs.ItemsSource = lignes
    End Sub

End Class
