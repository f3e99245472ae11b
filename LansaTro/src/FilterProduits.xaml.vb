Imports System.Windows.Controls

Public Class FilterProduits

    ''' <summary>
    ''' Text boxes declared in the XAML stay null until InitializeComponent runs.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez ici tout code d'initialisation supplémentaire.
    End Sub
End Class
