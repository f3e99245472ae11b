' Lets the user pick a base and a presentation, then shows and edits the EvreMex tariffs for that
' choice, either worldwide or for the base region. Init must run before OK is clicked, because it
' creates the view model that the OK, close, edit and save handlers all use. OK locks the choice
' panel and fills the tariff grid. Editing a cell shows the save button only while the view model
' reports changes. Close steps back one level: from the grid to the choice panel, then from the
' choice panel to an empty page.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Navigation

Partial Public Class TarifEvremex

  Private EcranEnCours As Declarations.EtatEcran
  Private parentPage As Param_Eleveur
  Private WithEvents navigation As NavigationService
  Private ViewModel As EvremexTarifViewModel
  ''' <summary>
  ''' Scope chosen by Init; it sets the view model type and the title.
  ''' </summary>
  Private _ecranEnCours As Declarations.Location

  Public Function OnBrowseBack() As System.Windows.Input.ExecutedRoutedEventHandler
    Return Nothing
  End Function

  ''' <summary>
  ''' The tariff grid and the save button start hidden, so only the choice panel is usable until OK
  ''' is clicked.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
    GestionApplication.TraduireForm(Me)
    ucBandeauButtons.InitFermer()
    ChargerListePresentation()
    ChargerListeBase()
    grdTarif.Visibility = Windows.Visibility.Collapsed
    ucBandeauButtons.CacherBtnEnregistrer()
  End Sub

  ''' <summary>
  ''' Only MONDIAL and REGIONAL create a view model; any other value leaves ViewModel unset for the
  ''' later handlers.
  ''' </summary>
  Public Sub Init(ecran As Declarations.Location)
    _ecranEnCours = ecran
    Select Case _ecranEnCours
      Case Declarations.Location.MONDIAL
        txtbTitre.Text = TraitementChaines.Traduire("Tarif EvreMex", False, False, "")
        ViewModel = New EvremexTarifMondialViewModel
      Case Declarations.Location.REGIONAL
        Dim Region = RegionRepository.GetElementByCode(Declarations.CODE_REGION_BASE)
        ' For the regional case, the title ends with the name of the region whose code is
        ' CODE_REGION_BASE.
        txtbTitre.Text = TraitementChaines.Traduire("Tarif EvreMex", False, False, "") & " - " & Region.Nom
        ViewModel = New EvremexTarifRegionalViewModel
    End Select
    ' Only the plain tariff text box is shown; the worldwide, margin and regional ones stay
    ' collapsed in both cases.
    txtTarif.Visibility = Windows.Visibility.Visible
    txtTarifMondial.Visibility = Windows.Visibility.Collapsed
    txtTarifMarge.Visibility = Windows.Visibility.Collapsed
    txtTarifRegional.Visibility = Windows.Visibility.Collapsed
  End Sub

  Private Sub ChargerListePresentation()
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

    Try
      cboPresentation.ItemsSource = EvremexRecetteViewModel.GetListePresentation()
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  Private Sub ChargerListeBase()
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

    Try
      cboBase.ItemsSource = EvremexRecetteViewModel.GetListeBase()
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  Private Sub ChargerListeTarifs(codePresentation As Integer)
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

    Try
      dgTarif.ItemsSource = ViewModel.GetListeTarifs(codePresentation)
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
    End Try
  End Sub

#Region "Events"
  ''' <summary>
  ''' Both lists need a selection before the view model is initialised; a missing one shows a
  ''' message and stops.
  ''' </summary>
  Private Sub BtnOKClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
    If IsNothing(cboBase.SelectedItem) Then
      FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous devez choisir une base !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
      Exit Sub
    End If

    If IsNothing(cboPresentation.SelectedItem) Then
      FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous devez choisir une présentation !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
      Exit Sub
    End If
    ViewModel.Init(cboBase.SelectedItem, cboPresentation.SelectedItem)
    ' Tariffs are loaded by the presentation code the view model kept from Init, not from the
    ' combo box directly.
    ChargerListeTarifs(ViewModel.presentationChoisi.Code_evremex_presentation)
    grdTarif.Visibility = Windows.Visibility.Visible
    grdChoix.IsEnabled = False
    btnOK.IsEnabled = False
    ucBandeauButtons.CacherBtnEnregistrer()
  End Sub

  ''' <summary>
  ''' Returns False only when the user cancels or saving fails, so a caller can keep the grid open.
  ''' </summary>
  Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
    'Si grille fermée, on revient à la page précédente
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

    If grdTarif.Visibility = Windows.Visibility.Collapsed Then
      If grdChoix.IsEnabled Then
        ' When the grid is closed and the choice panel is active, only the close button itself
        ' navigates away; any other sender just gets True.
        If sender.Equals(ucBandeauButtons.btnFermer) Then
          NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        Else
          Return True
        End If
      Else
        grdChoix.IsEnabled = True
        btnOK.IsEnabled = True
        grdTarif.Visibility = Windows.Visibility.Collapsed
        Return True
      End If
    Else
      'Si on des modifications : 
      If ViewModel.ModificationApportee() Then
        Dim reponse = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)
        If reponse = MsgBoxResult.Yes Then
          If Not EnregistrerModifications() Then
            Return False
          End If
        ElseIf reponse = MsgBoxResult.Cancel Then
          Return False
        End If
      End If
      ucBandeauButtons.CacherBtnEnregistrer()
      dgTarif.ItemsSource = Nothing
      grdTarif.Visibility = Windows.Visibility.Collapsed
      grdChoix.IsEnabled = True
      btnOK.IsEnabled = True
      ViewModel.NettoyerValeurs()
      ' The handler calls itself again with the button bar as sender. At that point the grid is
      ' collapsed and the choice panel is enabled. Since that sender is not btnFermer, the second
      ' pass returns True without navigating.
      If Not sender.Equals(ucBandeauButtons) Then
        BtnFermerClick(ucBandeauButtons, New RoutedEventArgs())
      End If
      Return True
    End If
    Return True
  End Function

  ''' <summary>
  ''' Rechecks the view model after each cell edit, so the save button hides again when the edits no
  ''' longer count as a change.
  ''' </summary>
  Private Sub DgTarifCellEditEnding(sender As Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgTarif.CellEditEnding
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

    If ViewModel.ModificationApportee() Then
      ucBandeauButtons.AfficherBtnEnregistrer()
    Else
      ucBandeauButtons.CacherBtnEnregistrer()
    End If

  End Sub

  ''' <summary>
  ''' Returns False if validation fails or saving throws. A throw also discards pending inserts and
  ''' deletes, and the save button stays visible.
  ''' </summary>
  Private Function EnregistrerModifications() As Boolean
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

    Try
      If ViewModel.Valider Then
        ViewModel.SauvegarderTarifs()
        ucBandeauButtons.CacherBtnEnregistrer()
      Else
        Return False
      End If
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
      GestionBase.DiscardInsertsAndDeletes()
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' The result is ignored here, and a failed save leaves the grid as it is.
  ''' </summary>
  Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
    Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

    EnregistrerModifications()
  End Sub
#End Region

End Class
