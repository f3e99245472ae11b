Imports System.Windows
Imports System.Windows.Controls
Imports System.Reflection.MethodBase
Imports Microsoft.Win32

Public Class PremierePageCalcul
    Dim menuView As MenuIcownicView = MenuIcownicView.Instance
    Dim rationEnCours As New Ration
    Dim rationSource As New Ration

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitCalcul()
        ucPremiereEtape.Init()

        'On initialise la première etape
        rationEnCours.InitialiserPremiereEtape()

        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(GetCurrentMethod)
        NavigationService.Navigate(New CalculVide)
    End Sub

    Private Sub CacherTousLesBoutonsAction()
        Logger.EcritFunctionName(GetCurrentMethod)
        ucBandeauButtons.CacherTousLesBoutonsAction()
    End Sub

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(GetCurrentMethod)
        CacherTousLesBoutonsAction()
        ' Always False when passed here.
        Dim accesFormATValideOK As Boolean = False

        ucBandeauButtons.MiseAJourAffichageBoutonAction(rationEnCours.EtapeEnCours.Numero, rationEnCours, accesFormATValideOK)

    End Sub


    Private Sub ucBandeauButtons_BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(GetCurrentMethod)

        ' Fresh rations on every click, so nothing from an earlier validation or dialog carries
        ' over; the current ration starts as a copy of the initialised source.
        rationEnCours = New Ration
        rationSource = New Ration
        rationSource.InitialiserPremiereEtape()
        rationEnCours.CopyFrom(rationSource)
        ' Set after CopyFrom so the copy cannot overwrite it.
        rationEnCours.Code_methode_calcul = 1

        'Récupère les infos saisies necessaires pour 
        ' la suite : Une fois les données valides, on les 
        'insère dans rationEnCours
        If Not ucPremiereEtape.Valider(rationSource, rationEnCours) Then
            ' Invalid input stops here, and no calculation window opens.
            Exit Sub
        End If

        Dim formCalculRation As New CalculRation

        ' A null check state counts as unchecked, which takes the existing-ration path.
        If (ucPremiereEtape.optCalculNouveau.IsChecked.GetValueOrDefault()) Then
            formCalculRation.InitAtelier(ucPremiereEtape.premierePageView)
        Else
            formCalculRation.Init(rationSource, ucPremiereEtape.chkConserverNutriments.IsChecked.Value)
        End If

        menuView.CalculLance = True
        Dim windowVideRation = New WindowVide With {.Content = formCalculRation, .Owner = MyMainWindow}

        windowVideRation.InitCalcul()
        formCalculRation.InitParent(windowVideRation)
        ' ShowDialog blocks until the window closes, so the reload below sees whatever the
        ' calculation changed.
        windowVideRation.ShowDialog()
        'maj vue : si des infos sont revenues du calcul matière
        'ceci a mis à jour la page
        ucPremiereEtape.RechargerPremiereEtape()
    End Sub
End Class
