Imports System.Windows.Controls

Namespace Produits.View
    Public Class ProprietesRation

        ''' <summary>
        ''' Layout only; the price grid grdPrix is declared without content.
        ''' </summary>
        Public Sub New()
            ' Cet appel est requis par le concepteur.
            InitializeComponent()

        End Sub

    End Class
End Namespace
