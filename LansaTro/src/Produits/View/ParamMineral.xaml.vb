Imports System.Windows.Controls

Namespace Produits.View
    Public Class ParamMineral
        Inherits UserControl

        ''' <summary>
        ''' Layout only; the markup holds an empty two-column grid.
        ''' </summary>
        Public Sub New()
            ' Cet appel est requis par le concepteur.
            InitializeComponent()
        End Sub

    End Class
End Namespace
