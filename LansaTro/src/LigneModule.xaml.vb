Imports System.Windows
Imports System.Windows.Controls
Partial Public Class LigneModule : Inherits UserControl
    'Element contenu dans la ligne
    Private elementEnCours As IModuleRegionalElement
    'Signal pour la modification d'une ligne - Uniquement en INPUT
    Public Event LigneModuleCheckedChanged As EventHandler
    Public Event LigneModuleDateChanged As EventHandler
    Private afficheDate As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns Nothing until Init has run.
    ''' </summary>
    Public Function GetModule() As IModuleRegionalElement
        Return elementEnCours
    End Function

    'Initialise la ligne comme étant un elementInput de l'element passé en paramètre
    Public Sub Init(ByVal element As IModuleRegionalElement, Optional ByVal afficheDate As Boolean = True)
        elementEnCours = element
        Me.DataContext = elementEnCours
        Me.afficheDate = afficheDate
        If afficheDate Then
            txtDateApplication.Visibility = Windows.Visibility.Visible
        Else
            txtDateApplication.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    'Evènement bouton Nom sélectionné
    Private Sub txtNom_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtNom.Checked
        ' Checked can fire before Init; with no element it does nothing and raises no event.
        If IsNothing(elementEnCours) Then Return

        'Si la date administration n'est pas renseignée, on met celle du jour
        If IsNothing(elementEnCours.Date_application) Then
            elementEnCours.Date_application = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day) 'Supprime les heures, minutes et secondes
        End If

        ' A row set up without the date box keeps it hidden even when ticked.
        If afficheDate Then
            txtDateApplication.Visibility = Windows.Visibility.Visible
        End If
        ' The sender passed on is the module element, not the row.
        RaiseEvent LigneModuleCheckedChanged(elementEnCours, New RoutedEventArgs())
    End Sub

    'Evènement bouton Nom déselectionné
    Private Sub txtNom_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtNom.Unchecked
        If IsNothing(elementEnCours) Then Return

        'Supprime la date administration
        elementEnCours.Date_application = Nothing
        ' The box is hidden whatever afficheDate says.
        txtDateApplication.Visibility = Windows.Visibility.Collapsed
        RaiseEvent LigneModuleCheckedChanged(elementEnCours, New RoutedEventArgs())
    End Sub

    'Evènement textBox Date application modifiée
    Private Sub txtDateApplication_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDateApplication.TextChanged
        ' There is no element check here, so the sender is Nothing before Init, and this fires on
        ' every keystroke.
        RaiseEvent LigneModuleDateChanged(elementEnCours, New RoutedEventArgs())
    End Sub
End Class
