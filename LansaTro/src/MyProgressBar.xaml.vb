' A progress bar control whose state lives in a ProgressBarView bound as its DataContext, with
' every cleanup, setter and validation call forwarded unchanged to that view. Only the header
' label's visibility is handled by the control itself.
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls
#End Region

Public Class MyProgressBar

    ''' <summary>
    ''' Created with the control, so the constructor can bind it and forwarding calls reach a view
    ''' even before anything is assigned to View.
    ''' </summary>
    Private _view As New ProgressBarView
    Public Property View() As ProgressBarView
        Get
            Return Me._view
        End Get
        Set(ByVal value As ProgressBarView)
            Me._view = value
        End Set
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Called after InitializeComponent so the form's controls already exist when it runs.
        GestionApplication.TraduireForm(Me)

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me._view

    End Sub

    ''' <summary>Whether the header line (Entete) shows under the bar.</summary>
    Public Property EnteteVisible As Visibility
        Get
            ' Reads and writes lblProgress directly rather than going through the view.
            Return lblProgress.Visibility
        End Get
        Set(value As Visibility)
            lblProgress.Visibility = value
        End Set
    End Property

#Region "Functions"

    Public Sub NettoyerProgressBar()
        Me.View.Nettoyage()
    End Sub

    Public Sub SetMax(ByVal max As Integer)
        Me.View.SetMax(max)
    End Sub

    Public Sub SetPbValue(ByVal value As Integer)
        Me.View.SetPbValue(value)
    End Sub

    Public Sub SetEntete(ByVal entete As String)
        Me.View.SetEntete(entete)
    End Sub

    Public Sub SetPatience(ByVal patience As String)
        Me.View.SetPatience(patience)
    End Sub

    Friend Sub UpdateEnteteAuto()
        Me.View.UpdateEnteteAuto()
    End Sub

    Friend Function Valide(ByVal progressPercentage As Integer) As Boolean
        Return Me.View.Valide(progressPercentage)
    End Function

#End Region


End Class
