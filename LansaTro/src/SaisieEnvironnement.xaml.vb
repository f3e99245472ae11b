' A WPF control for choosing three environment adjustments (building, straw and water), each from
' three radio options, and combining them into one integer score. Set methods map a value to its
' radio button; Get methods map the checked button back to a value. Values arrive from either
' effect type through Init, or from a repository lookup by breeder and production code. Each time
' the control becomes visible it snapshots the current choices. Closing restores that snapshot,
' discarding edits, while validating stores the sum in resultat and raises Valider.
Imports System.Windows

Public Class SaisieEnvironnement
    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler

    ''' <summary>
    ''' Written only on validation, as the sum of the three adjustments, so it ranges from -50 to
    ''' 50; e.g. building option 3, straw option 1, water option 3 gives 20 - 20 + 10 = 10.
    ''' </summary>
    Public resultat As Integer
    ''' <summary>
    ''' Snapshot of the choices taken by SaveState when the control is shown, and read back by
    ''' RestoreState.
    ''' </summary>
    Private paille As Integer = 0
    Private eau As Integer = 0
    Private batiment As Integer = 0


    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ucBandeauButtons.InitValiderFermer()

    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Restores the snapshot before raising Fermer, so listeners see the choices as they were
        ' when the control was opened.
        RestoreState()
        RaiseEvent Fermer(sender, e)
    End Sub

    Public Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        resultat = GetBatiment() + GetPaille() + GetEau()
        RaiseEvent Valider(sender, e)
    End Sub
    Public Sub MiseAJoursEnvironnement()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Selects the middle option of each group, which the Get methods read as 0.
        optBatiment2.IsChecked = True
        optEau2.IsChecked = True
        optPaille2.IsChecked = True
    End Sub

    Public Sub Init(environnement As EffetEnvironnementEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        SetBatiment(environnement.Batiment)
        SetPaille(environnement.Paille)
        SetEau(environnement.Eau)
    End Sub

    Public Sub Init(environnement As EffetEnvironnementCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        SetBatiment(environnement.Batiment)
        SetPaille(environnement.Paille)
        SetEau(environnement.Eau)
    End Sub

    ''' <summary>
    ''' Option 1 gives -20 and option 3 gives +20; the middle option, or no checked option, gives 0.
    ''' </summary>
    Public Function GetBatiment() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim retour As Integer = 0

        If optBatiment1.IsChecked Then
            retour -= 20
        ElseIf optBatiment3.IsChecked Then
            retour += 20
        End If

        Return retour
    End Function

    ''' <summary>
    ''' Water uses a step of 10 instead of the 20 used by building and straw.
    ''' </summary>
    Public Function GetEau() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim retour As Integer = 0

        If optEau1.IsChecked Then
            retour -= 10
        ElseIf optEau3.IsChecked Then
            retour += 10
        End If

        Return retour
    End Function

    Public Function GetPaille() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim retour As Integer = 0

        If optPaille1.IsChecked Then
            retour -= 20
        ElseIf optPaille3.IsChecked Then
            retour += 20
        End If

        Return retour
    End Function

    Public Sub ChargerEnvironnementEleveur(codeEleveur As Integer, codeProduction As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim environnement = EffetEnvironnementRepository.GetListeElementsEleveur(codeEleveur, codeProduction)
        ' When the repository finds nothing, all three groups fall back to the neutral middle
        ' option.
        If (Not IsNothing(environnement)) Then
            SetBatiment(environnement.Batiment)
            SetPaille(environnement.Paille)
            SetEau(environnement.Eau)
        Else
            SetBatiment(0)
            SetPaille(0)
            SetEau(0)
        End If

    End Sub

    ''' <summary>
    ''' Only -20, 0 and 20 select a button; any other value matches no case and leaves the current
    ''' selection unchanged.
    ''' </summary>
    Private Sub SetBatiment(valeur As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Select Case (valeur)
            Case -20
                optBatiment1.IsChecked = True
            Case 0
                optBatiment2.IsChecked = True
            Case 20
                optBatiment3.IsChecked = True
        End Select
    End Sub

    Private Sub SetPaille(valeur As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Select Case (valeur)
            Case -20
                optPaille1.IsChecked = True
            Case 0
                optPaille2.IsChecked = True
            Case 20
                optPaille3.IsChecked = True
        End Select
    End Sub

    Private Sub SetEau(valeur As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Select Case (valeur)
            Case -10
                optEau1.IsChecked = True
            Case 0
                optEau2.IsChecked = True
            Case 10
                optEau3.IsChecked = True
        End Select
    End Sub

    ''' <summary>
    ''' The snapshot is taken only when the control becomes visible, not when it is hidden.
    ''' </summary>
    Private Sub SaisieEnvironnementIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Me.Visibility = Windows.Visibility.Visible Then
            SaveState()
        End If
    End Sub

    Private Sub SaveState()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        batiment = GetBatiment()
        paille = GetPaille()
        eau = GetEau()
    End Sub

    Private Sub RestoreState()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The saved values came from the Get methods, so each one matches a case in its Set
        ' method.
        SetBatiment(batiment)
        SetPaille(paille)
        SetEau(eau)
    End Sub
End Class
