' User control that shows NutrimentCalcul rows in dgNutriments under a title looked up from a
' numeric code, and hides itself when it has no rows.
Imports System.Linq.Expressions

Public Class PaveControl

    Private _nutrimentsPave As List(Of NutrimentCalcul)
    Private _code As Integer

    Public Property nutrimentsPave As List(Of NutrimentCalcul)
        Set(value As List(Of NutrimentCalcul))
            _nutrimentsPave = value
            dgNutriments.ItemsSource = _nutrimentsPave
            ' Nothing and an empty list are treated alike, so the control collapses and takes no
            ' layout space.
            If IsNothing(_nutrimentsPave) OrElse _nutrimentsPave.Count = 0 Then
                Me.Visibility = Windows.Visibility.Collapsed
            Else
                Me.Visibility = Windows.Visibility.Visible
            End If
        End Set
        Get
            Return _nutrimentsPave
        End Get
    End Property

    Public Property NomPave As String

    Public Property Code As Integer
        Set(value As Integer)
            _code = value
            ' The title is always the name that RenvoieNom returns for the "PAVE" kind with this
            ' code.
            NomPave = GestionDonnees.RenvoieNom(Code, "PAVE", "", "", "", False, True, False, "")
            txtTitreNutriments.Text = NomPave

        End Set
        Get
            Return _code
        End Get
    End Property

  

    Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' The list is still Nothing at this point, so the grid gets its data from ItemsSource in
        ' the setter.
        Me.DataContext = nutrimentsPave
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub


   
End Class
