Imports System.Reflection

''' <summary>
''' The calculation action chosen for a ration (ACTION_CALCUL: 1 Proficell, 2 Excelflore,
''' 3 Sandibpro, 4 Twinboost), the actions its production offers, and the flags the requirement
''' and indicator calculations read.
''' </summary>
Public Class RationActionCalculViewModel
    Implements ICloneable

    ''' <summary>Raised when the chosen action changes.</summary>
    Public Event Etape2Change(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Private _listeActionCalcul As ActionCalcul
    ''' <summary>The action chosen for the ration, Nothing for none.</summary>
    Public Property ListeActionCalcul As ActionCalcul
        Get
            Return _listeActionCalcul
        End Get
        Set(value As ActionCalcul)
            If Not Object.Equals(_listeActionCalcul, value) Then
                _listeActionCalcul = value
                RaiseEvent Etape2Change(Me, New RoutedEventArgs)
            End If
        End Set
    End Property

    Public Property ListeActionsDisponibles As List(Of ActionCalcul)

    Public Property ActionProficell As Boolean
    Public Property ActionExcelflore As Boolean
    Public Property ActionSandibpro As Boolean
    Public Property ActionTwinboost As Boolean
    Public Property ActionCarnelite As Boolean

    ''' <summary>The action saved with the calculation (CALCUL_ACTION_CALCUL) for this user.</summary>
    Public Sub ChargerActionsSauvegardees(codeCalcul As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Me.ListeActionCalcul = (From cac In db.CalculActionCalcul
                                Join ac In db.ActionCalcul On cac.Code_action_calcul Equals ac.Code_action_calcul
                                Where cac.Code_calcul = codeCalcul AndAlso cac.Code_user = CODE_TECHNICIEN_BASE AndAlso cac.Code_region_user = CODE_REGION_BASE
                                Select ac).FirstOrDefault()
    End Sub

    Public Sub ChargerListeActionsCalcul(codeProduction As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Me.ListeActionsDisponibles = ActionCalculViewModel.GetListeActionCalculByProduction(codeProduction)
    End Sub

    ''' <summary>Sets the action flags from the chosen action; Carnelite has no code here and keeps its value.</summary>
    Public Sub InitValeursActionCalcul()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim code As Integer = If(IsNothing(Me.ListeActionCalcul), 0, Me.ListeActionCalcul.Code_action_calcul)
        Me.ActionProficell = (code = 1)
        Me.ActionExcelflore = (code = 2)
        Me.ActionSandibpro = (code = 3)
        Me.ActionTwinboost = (code = 4)
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
    ''' <summary>Takes the action chosen on screen and sets the flags from it.</summary>
    Public Sub InitActionCalcul(action As ActionCalcul)
        Me.ListeActionCalcul = action
        InitValeursActionCalcul()
    End Sub
End Class
