''' <summary>
''' The main menu of the Lornenia editions: the menu of the shared Icownic screens (CalculVide,
''' ProduitVide), whose main-menu layout those editions bring back on the start page.
''' </summary>
Public NotInheritable Class MenuLorneniaView
    Public Shared ReadOnly Property Instance As MenuIcownicView
        Get
            Return MenuIcownicView.Instance
        End Get
    End Property
End Class
