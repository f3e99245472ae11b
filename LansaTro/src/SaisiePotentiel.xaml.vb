' A WPF user control that lets the user pick a potential from three option buttons standing for
' -50, 0 and 50. SetPotentiel turns an integer into a checked option, and GetPotentiel turns the
' checked option back into an integer. When the control is shown, the current value is saved in a
' private field. Closing restores that saved value. Validating copies the selection into resultat
' and raises Valider for the host.
Imports System.Windows
Imports System.Windows.Controls

Public Class SaisiePotentiel


    Public Event Valider As EventHandler
    Public Event Fermer As EventHandler

    ''' <summary>
    ''' Written only by BtnValiderClick, so the host should read it after Valider is raised.
    ''' </summary>
    Public resultat As Integer
    ''' <summary>
    ''' Snapshot taken by SaveState when the control is shown, and reapplied by RestoreState on
    ''' close.
    ''' </summary>
    Private potentiel As Integer = 0


    ''' <summary>
    ''' Constructeur par defaut
    ''' </summary>    
    Public Sub New()

        Me.InitializeComponent()
        ucBandeauButtons.InitValiderFermer()

    End Sub


    ''' <summary>
    ''' Bouton fermer clické
    ''' </summary>    
    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'on restaure l'ancien état avant de sortir
        RestoreState()
        RaiseEvent Fermer(sender, e)

    End Sub

    ''' <summary>
    ''' Bouton valider cliqué
    ''' </summary>    
    Public Sub BtnValiderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        resultat = GetPotentiel()
        RaiseEvent Valider(sender, e)

    End Sub


    ''' <summary>
    ''' Déselectionne le bouton état
    ''' </summary>    
    Public Sub MiseAJoursPotentiel()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Checks the middle option, which GetPotentiel reads back as 0.
        optPotentiel2.IsChecked = True

    End Sub

    ''' <summary>
    ''' Initialisation du potentiel
    ''' </summary> 
    Public Sub Init(ByVal valeur As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        SetPotentiel(valeur)

    End Sub

    ''' <summary>
    ''' Retourne le potentiel
    ''' </summary>    
    Public Function GetPotentiel() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim valeurPotentiel As Integer = 0

        ' The middle option and the case where no option is checked both fall through and return
        ' 0.
        If (optPotentiel1.IsChecked) Then
            valeurPotentiel -= 50
        ElseIf (optPotentiel3.IsChecked) Then
            valeurPotentiel += 50
        End If

        Return valeurPotentiel
    End Function

    ''' <summary>
    ''' charge le potentiel d'un eleveur
    ''' </summary>    
    Public Sub ChargerPotentielEleveur(ByVal potentielEleveur As CritereCommunEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If (Not IsNothing(potentielEleveur)) Then
            ' Val reads the leading number of the text, so "-50" becomes -50 and "50.4" becomes 50
            ' after CInt rounding. A value such as 25 matches no case in SetPotentiel and leaves
            ' the current selection unchanged.
            SetPotentiel(CInt(Val(potentielEleveur.Valeur)))
        Else
            SetPotentiel(0)
        End If

    End Sub


    ''' <summary>
    ''' charge le potentiel d'un eleveur
    ''' </summary>    
    Public Sub ChargerPotentielEleveur(ByVal potentielEleveur As TableauCriteresProduction)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If (Not IsNothing(potentielEleveur)) Then
            SetPotentiel(CInt(Val(potentielEleveur.Valeur)))
        Else
            SetPotentiel(0)
        End If

    End Sub

    ''' <summary>
    ''' Initialisation du potentiel
    ''' </summary>    
    Private Sub SetPotentiel(ByVal valeur As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Any other value leaves the buttons exactly as they were, with no option cleared.
        Select Case valeur
            Case -50
                optPotentiel1.IsChecked = True
            Case 0
                optPotentiel2.IsChecked = True
            Case 50
                optPotentiel3.IsChecked = True
        End Select

    End Sub


    ''' <summary>
    ''' Gère l'affichage du user control
    ''' </summary>    
    Private Sub SaisiePotentielIsVisibleChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' IsVisibleChanged fires both when the control is shown and when it is hidden, so the
        ' snapshot is only taken while Visibility is Visible.
        If (Me.Visibility = Visibility.Visible) Then
            SaveState()
        End If

    End Sub


    ''' <summary>
    ''' Gère la sauvegarde de l'état
    ''' </summary>
    Private Sub SaveState()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.potentiel = Me.GetPotentiel

    End Sub

    ''' <summary>
    ''' Gère la restoration de l'état
    ''' </summary>
    Private Sub RestoreState()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Uses the same mapping as SetPotentiel, so a saved 50 checks optPotentiel3 again.
        Me.SetPotentiel(Me.potentiel)

    End Sub


End Class
