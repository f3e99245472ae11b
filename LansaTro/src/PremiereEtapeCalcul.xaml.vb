' A WPF user control for the first step of a calculation, where the user picks an eleveur and an
' atelier and chooses between a new calculation and an opened or archived one. It sets a
' PremierePageView as its DataContext and passes loading, reloading and validation on to it. It
' also handles that view model's events, so mode changes raised there take the same path as the
' radio button clicks. Opening or archive mode loads the calculation list and shows the
' calculation picker and the keep-nutrients checkbox, while new mode hides both.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Public Class PremiereEtapeCalcul
    Inherits UserControl

#Region "Declarations"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to it; assigning another instance
    ''' moves those handlers to the new object.
    ''' </summary>
    Public WithEvents premierePageView As PremierePageView = New PremierePageView
#End Region

#Region "Constructeur"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez les initialisations après l'appel InitializeComponent().
        Me.DataContext = premierePageView
    End Sub
#End Region

#Region "Fonctions privees"
    Public Sub Init()
        premierePageView.InitPremierePage()
        ' Calls the handler directly to force new-calculation visibility; it does not set
        ' IsChecked on the radio button.
        OptCalculNouveauClick(Me.optCalculNouveau, New RoutedEventArgs)
    End Sub

    Public Sub ChargerListeEleveur()
        Call premierePageView.InitPremierePage()
        ' The page is reinitialised before the atelier list is loaded.
        Call premierePageView.ChargerListeAtelier()
    End Sub

    Private Sub NouveauCalcul()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        stkNouveauCalcul.Visibility = Windows.Visibility.Collapsed
        chkConserverNutriments.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub OuvertureCalcul()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Call premierePageView.ChargerListeCalculs()
        stkNouveauCalcul.Visibility = Windows.Visibility.Visible
        chkConserverNutriments.Visibility = Windows.Visibility.Visible
    End Sub
#End Region

#Region "Evennements"
    Private Sub OptCalculNouveauClick(sender As Object, e As RoutedEventArgs) Handles optCalculNouveau.Click
        NouveauCalcul()
    End Sub

    Private Sub OptCalculOuvertureClick(sender As Object, e As RoutedEventArgs) Handles optCalculOuverture.Click
        OuvertureCalcul()
    End Sub

    ''' <summary>
    ''' Mode changes raised by the view model reuse the click logic, keeping control visibility in
    ''' step with the view model.
    ''' </summary>
    Private Sub OptCalculNouveauViewClick() Handles premierePageView.OptCalculNouveauClick
        NouveauCalcul()
    End Sub

    Private Sub OptCalculOuvertureViewClick() Handles premierePageView.OptCalculOuvertureClick
        OuvertureCalcul()
    End Sub

    ''' <summary>
    ''' Archive mode shows the same list and controls as opening mode.
    ''' </summary>
    Private Sub OptCalculArchiveClick(sender As Object, e As RoutedEventArgs) Handles optCalculArchive.Click
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Call premierePageView.ChargerListeCalculs()
        stkNouveauCalcul.Visibility = Windows.Visibility.Visible
        chkConserverNutriments.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub BtnAjoutEleveurClick(sender As Object, e As RoutedEventArgs) Handles btnAjoutEleveur.Click
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim ajEleveur As Param_Eleveur = New Param_Eleveur
        Call ajEleveur.Init(Me)

        Dim MyWindowAjout As New WindowVide With {
            .Owner = MyMainWindow,
            .Content = ajEleveur
            }

        ' ShowDialog blocks until the owned window closes, so the control waits for the eleveur
        ' page to finish.
        MyWindowAjout.ShowDialog()
    End Sub

    Private Sub BtnModifEleveurClick(sender As Object, e As RoutedEventArgs) Handles btnModifEleveur.Click
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim modifEleveur As Param_Eleveur = New Param_Eleveur
        ' With no eleveur selected, the CType yields Nothing and that is what Init receives.
        Call modifEleveur.Init(Me, CType(Me.cboChoixEleveur.SelectedItem, Eleveur))

        Dim MyWindowAjout As New WindowVide With {
            .Owner = MyMainWindow,
            .Content = modifEleveur
            }

        MyWindowAjout.ShowDialog()
    End Sub

    Private Sub CboCalculSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCalcul.SelectionChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' SelectionChanged also fires when the selection is cleared, so Nothing is skipped before
        ' the cast.
        If Not IsNothing(Me.cboCalcul.SelectedItem) Then
            EcritLog(CType(Me.cboCalcul.SelectedItem, Calcul).Nom)
        End If
    End Sub
#End Region

#Region "Fonctions friend"
    Friend Sub RechargerPremiereEtape()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        premierePageView.RechargerPremiereEtape()
    End Sub

    Public Sub InitParEleveur(newEleveur As Eleveur, pageEleveur As Param_Eleveur, Optional newAtelier As Atelier = Nothing)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Looked up by code so the combo receives the instance from EleveurViewModel rather than
        ' the passed object; the add and modify buttons are then hidden and disabled.
        Me.cboChoixEleveur.SelectedItem = EleveurViewModel.GetElementByCode(newEleveur.Code_eleveur, -1, -1)
        Me.btnAjoutEleveur.Visibility = Windows.Visibility.Collapsed
        Me.btnModifEleveur.Visibility = Windows.Visibility.Collapsed

        Me.btnAjoutEleveur.IsEnabled = False
        Me.btnModifEleveur.IsEnabled = False

        If Not IsNothing(newAtelier) Then
            Me.cboChoixAtelier.SelectedItem = AtelierViewModel.GetElementByCode(newAtelier.Code_atelier)
        End If
    End Sub

    Friend Sub InitAtelier(view As PremierePageView)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Me.premierePageView = view
        ' DataContext still points at the old instance, so it must be reset for the bindings to
        ' follow the new view model.
        Me.DataContext = Me.premierePageView
    End Sub

    Public Sub InitCalculExistant(newCalcul As Calcul, conserverNutriments As Boolean)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Me.cboChoixEleveur.SelectedItem = newCalcul.EleveurX
        Me.cboChoixAtelier.SelectedItem = newCalcul.ProductionX.AtelierX
        ' A Nothing Archive value counts as False, giving opening mode.
        If newCalcul.Archive.GetValueOrDefault() Then
            Me.optCalculArchive.IsChecked = True
            OptCalculArchiveClick(Me.optCalculArchive, New RoutedEventArgs)
        Else
            Me.optCalculOuverture.IsChecked = True
            OptCalculOuvertureClick(Me.optCalculOuverture, New RoutedEventArgs)
        End If
        Me.chkConserverNutriments.IsChecked = conserverNutriments
        ' Selected last, after the mode handler above has loaded the calculation list.
        Me.cboCalcul.SelectedItem = newCalcul
    End Sub

    Friend Function Valider(ByRef RationSource As Ration, ByRef rationEnCours As Ration) As Boolean
        ' ByRef lets the view model replace both rations seen by the caller.
        Return premierePageView.Valider(RationSource, rationEnCours)
    End Function
#End Region

    Private Sub PremiereEtapeCalcul_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Runs on every Loaded event, so the page reloads each time the control enters the visual
        ' tree.
        Me.premierePageView.RechargerPremiereEtape()
    End Sub
End Class
