''' <summary>
''' One line of the economic indicators panel: name, value and unit side by side.
''' </summary>
Public Class LigneIndicateurEconomiqueIcownic
    Inherits StackPanel

    Private ReadOnly txtNom, txtValeur, txtUnite As New TextBlock With {.Margin = New Thickness(0, 0, 5, 0)}

    Public Sub New()
        Orientation = Orientation.Horizontal
        txtValeur.FontWeight = FontWeights.Bold
        Children.Add(txtNom)
        Children.Add(txtValeur)
        Children.Add(txtUnite)
    End Sub

    Public Property NomTraduction As String
        Get
            Return txtNom.Text
        End Get
        Set(value As String)
            txtNom.Text = value
        End Set
    End Property

    Public Property ValeurSansUnite As String
        Get
            Return txtValeur.Text
        End Get
        Set(value As String)
            txtValeur.Text = value
        End Set
    End Property

    Public Property UniteMesure As String
        Get
            Return txtUnite.Text
        End Get
        Set(value As String)
            txtUnite.Text = value
        End Set
    End Property
End Class

''' <summary>
''' One line of the banknote's indicators: name and value with its unit.
''' </summary>
Public Class LigneIndicateurEconomiqueCaltalin
    Inherits LigneIndicateurEconomiqueIcownic

    Public Property Valeur As String
        Get
            Return ValeurSansUnite
        End Get
        Set(value As String)
            ValeurSansUnite = value
        End Set
    End Property
End Class
