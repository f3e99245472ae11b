''' <summary>
''' View model of MyProgressBar: the bar's maximum and value, the header line and the "please wait"
''' line shown under it.
''' </summary>
Public Class ProgressBarView
    Inherits MyBaseViewModel

    Public Property Maximum As Integer
    Public Property Valeur As Integer
    Public Property Entete As String = ""
    Public Property Patience As String = ""

    Public Sub Nettoyage()
        Me.Maximum = 0
        Me.Valeur = 0
        Me.Entete = ""
        Me.Patience = ""
        OnPropertyChanged()
    End Sub

    Public Sub SetMax(ByVal max As Integer)
        Me.Maximum = max
        OnPropertyChanged("Maximum")
    End Sub

    Public Sub SetPbValue(ByVal value As Integer)
        Me.Valeur = value
        OnPropertyChanged("Valeur")
    End Sub

    Public Sub SetEntete(ByVal entete As String)
        Me.Entete = entete
        OnPropertyChanged("Entete")
    End Sub

    Public Sub SetPatience(ByVal patience As String)
        Me.Patience = patience
        OnPropertyChanged("Patience")
    End Sub

    ''' <summary>The header shows how far the bar is: value / maximum.</summary>
    Public Sub UpdateEnteteAuto()
        SetEntete(Me.Valeur & " / " & Me.Maximum)
    End Sub

    ''' <summary>True when the progress reported lies within the bar (0 to Maximum).</summary>
    Public Function Valide(ByVal progressPercentage As Integer) As Boolean
        Return progressPercentage >= 0 AndAlso progressPercentage <= Me.Maximum
    End Function
End Class
