Imports System.Windows.Controls

Namespace Produits.View
    ''' <summary>
    ''' Logs its construction; the objective and type lists declare no ItemsSource.
    ''' </summary>
    Public Class ParametresMineraux

        Public Sub New()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Cet appel est requis par le concepteur.
            InitializeComponent()
        End Sub

    End Class
End Namespace
