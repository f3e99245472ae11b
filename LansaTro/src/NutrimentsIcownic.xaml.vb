Imports System.Reflection

Public Class NutrimentsIcownic
    Private rationEnCours As Ration
    Public Sub New()
        InitializeComponent()
        TraduireForm(Me)
    End Sub
    ''' <summary>
    ''' Builds a new view model on each call instead of updating the old one, so every refresh fully
    ''' replaces the displayed data.
    ''' </summary>
    Public Sub Rafraichit(newRation As Ration)
        EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim np = New NutrimentsIcownicView
        ' Needs newRation.EtapeEnCours.Donnees non-null; only the current step's data reaches the
        ' view.
        np.Init(newRation.Code_production, newRation.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours, newRation.EtapeEnCours.Donnees.Apports.MSTI)
        ' Assigning a new DataContext makes WPF re-evaluate this control's bindings against the
        ' new view model.
        Me.DataContext = np
    End Sub
End Class
