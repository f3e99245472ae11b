Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

''' <summary>
''' Classe permettant de gérer l'affichage de la page permettant d'entrer ou modifier
''' les valeurs des abaques de croissance.
''' </summary>
''' <remarks></remarks>
Partial Public Class Param_Abaque
    Inherits Page

    Private EcranEnCours As EtatEcran
    
    Private CodeNiveau As Integer
    Private ParentPage As Param_Production
    Private ViewModel As AbaqueCroissanceViewModel
    'Variable gerant si une modification d'un document est apportee ou pas
    Private modificationApporte As Boolean = False


    ''' <summary>
    ''' Initialise la page pour qu'elle soit en relation avec sa page parent
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        'Appel les parametre du bandeau de boutons
        Call ucBandeauButtons.InitParametrage()
        ViewModel = New AbaqueCroissanceViewModel
        Call MiseAJourAffichageBoutonAction()
        ' Setting IsChecked below does not raise Click, so the two-year curve is loaded here by
        ' calling the handler directly.
        Call Opt2AnsClick(opt2ans, New RoutedEventArgs)
        opt2ans.IsChecked = True
    End Sub
    Sub Init(ByVal page As Param_Production)
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ParentPage = page

    End Sub

    ''' <summary>
    ''' Charge les donnees dans le datagrid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeAbaques()
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try

            Dim listeCourante As List(Of AbaqueCroissance) = AbaqueCroissanceViewModel.GetListeElements(CodeNiveau)

            ViewModel.OpenAbaque(listeCourante)

            dgAbaque.ItemsSource = ViewModel.AbaqueEnCours
            dgAbaque.UpdateLayout()
        Catch ex As Exception
            dgAbaque.ItemsSource = Nothing
            Call ucBandeauButtons.CacherBtnEnregistrer()
            modificationApporte = False
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Permet d'enregistrer les modifications faites sur cette page
    ''' </summary>
    ''' <remarks></remarks>
    Private Function EnregistrerModifications() As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        ' Saves the rows currently bound to the grid under the curve code selected at the time of
        ' saving.
        If Not ViewModel.SauvegarderAbaques(dgAbaque.ItemsSource.Cast(Of AbaqueCroissance).ToList(), CodeNiveau) Then Return False

        Call ucBandeauButtons.CacherBtnEnregistrer()
        modificationApporte = False
        ' A failed save returns False above and keeps the page open with its edits.
        Return True
    End Function

    ''' <summary>
    ''' Gère le clic sur le bouton Enregistrer
    ''' </summary>
    ''' <param name="sender">Element sur lequel le clic a été effectué</param>
    ''' <param name="e">Evènement associé au clic</param>
    ''' <remarks></remarks>
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If EnregistrerModifications() Then
           
            ' The modified flag is already cleared, so closing after a save asks no question.
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub


    ''' <summary>
    ''' Gère le clic sur le bouton Fermer
    ''' </summary>
    ''' <param name="sender">Element sur lequel le clic a été effectué</param>
    ''' <param name="e">Evènement associé au clic</param>
    ''' <remarks></remarks>
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If modificationApporte Then
            Dim reponse As Integer = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), vbYesNoCancel, Nothing)
            If reponse = vbYes Then
                If Not EnregistrerModifications() Then
                    Exit Sub
                End If
            ElseIf reponse = vbCancel Then

                Exit Sub
            Else
                Call ucBandeauButtons.AfficherBtnEnregistrer()
                modificationApporte = True
                DataContext = Nothing
            End If
        End If

      

        ' The page must be the direct content of a Window; any other parent makes this cast or the
        ' Close call fail.
        Dim win As Window = CType(Parent, Window)
        win.Close()

    End Sub

    ''' <summary>
    ''' Permet de mettre à jour l'affichage du bouton d'action Enregistrer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MiseAJourAffichageBoutonAction()
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, -1, Declarations.Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' Any change of current cell counts as a modification and shows Save, including moving between
    ''' cells without editing.
    ''' </summary>
    Private Sub DgAbaquesCurrentCellChanged(sender As Object, e As EventArgs) Handles dgAbaque.CurrentCellChanged
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Call ucBandeauButtons.AfficherBtnEnregistrer()
        modificationApporte = True
    End Sub

    Private Sub Opt2AnsClick(sender As Object, e As RoutedEventArgs) Handles opt2ans.Click
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If Not ModificationsEnregistreesOuAbandonnees() Then Exit Sub
        ' The "2 ans" option uses code 22 for both loading and saving.
        CodeNiveau = 22
        ChargerListeAbaques()
    End Sub

    Private Sub Opt3AnsClick(sender As Object, e As RoutedEventArgs) Handles opt3ans.Click
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If Not ModificationsEnregistreesOuAbandonnees() Then Exit Sub
        ' The "3 ans" option uses code 23 for both loading and saving.
        CodeNiveau = 23
        ChargerListeAbaques()
    End Sub

    ''' <summary>
    ''' Asks, as on closing, whether to save the edits of the curve shown before another one is
    ''' loaded. Cancel puts the option back on the curve shown and returns False.
    ''' </summary>
    Private Function ModificationsEnregistreesOuAbandonnees() As Boolean
        If modificationApporte Then
            Dim reponse As Integer = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), vbYesNoCancel, Nothing)
            If reponse = vbYes Then
                Return EnregistrerModifications()
            ElseIf reponse = vbCancel Then
                If CodeNiveau = 23 Then opt3ans.IsChecked = True Else opt2ans.IsChecked = True
                Return False
            End If
        End If
        Return True
    End Function

    Private Sub BtnReinitClick(sender As Object, e As RoutedEventArgs) Handles btnReinit.Click
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous vraiment remettre les valeurs initiales ?", False, False, ""), vbYesNo, Declarations.NOM_APPLI_AFFICHAGE) = vbYes Then
            ReinitialiserValeurs()
        End If
    End Sub

    Private Sub ReinitialiserValeurs()
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ViewModel.ReinitialiserValeurs()
        ' Rebinds the grid for the current curve once the reset is done.
        Call ChargerListeAbaques()
    End Sub

End Class
