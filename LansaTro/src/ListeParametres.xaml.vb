''' <summary>
''' Interaction logic for ListeParametres.xaml
''' </summary>
Partial Public Class ListeParametres
#Region "Declarations"
    ''' <summary>
    ''' Set only when the DataContext changes. DirectCast throws if it holds another type.
    ''' </summary>
    Private _viewModel As ListeParametresViewModel = Nothing
    Public Event EleveurAtelierModified()
#End Region

#Region " Constructeur "
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
    End Sub
#End Region


#Region " Glossaire "
    Private Sub ListeParametresDataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = DirectCast(Me.DataContext, ListeParametresViewModel)
    End Sub

    ''' <summary>
    ''' Every key release in dgParametres raises EleveurAtelierModified, including navigation keys,
    ''' with no check that a value changed.
    ''' </summary>
    Private Sub DgParametresKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles dgParametres.KeyUp
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod)
        RaiseEvent EleveurAtelierModified()
    End Sub

#End Region
End Class
