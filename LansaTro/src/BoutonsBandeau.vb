''' <summary>
''' The buttons of the BandeauButtons band. Each is a Button showing its action; the band's
''' ButtonsView shows or hides it and the page handles its Click.
''' </summary>
Public Class ucFermer
    Inherits Button
    Public Sub New()
        Content = "Fermer"
    End Sub
End Class

Public Class ucAjouter
    Inherits Button
    Public Sub New()
        Content = "Ajouter"
    End Sub
End Class

Public Class ucValider
    Inherits Button
    Public Sub New()
        Content = "Valider"
    End Sub
End Class

Public Class ucModifier
    Inherits Button
    Public Sub New()
        Content = "Modifier"
    End Sub
End Class

Public Class ucEnregistrer
    Inherits Button
    Public Sub New()
        Content = "Enregistrer"
    End Sub
End Class

Public Class ucImprimer
    Inherits Button
    Public Sub New()
        Content = "Imprimer"
    End Sub
End Class

Public Class ucSupprimer
    Inherits Button
    Public Sub New()
        Content = "Supprimer"
    End Sub
End Class

Public Class ucPermuter
    Inherits Button
    Public Sub New()
        Content = "Permuter"
    End Sub
End Class

''' <summary>
''' Calculate button; IsActiv is whether it can be pressed now.
''' </summary>
Public Class btnCalculer
    Inherits Button
    Public Sub New()
        Content = "Calculer"
    End Sub
    Public Property IsActiv As Boolean
        Get
            Return IsEnabled
        End Get
        Set(value As Boolean)
            IsEnabled = value
        End Set
    End Property
End Class

''' <summary>
''' Optimisation button (the mineral-a-la-carte calculation); IsCalcule tells whether that
''' calculation has been run for the ration shown.
''' </summary>
Public Class btnOptimisation
    Inherits Button
    Public Sub New()
        Content = "Optimisation"
    End Sub
    Public Property IsCalcule As Boolean
End Class
