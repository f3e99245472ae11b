Imports System.Windows

''' <summary>
''' Screen view model holding a header text, the menu panel visibility and a list of menus of which
''' one, MenuX, is shown; each setter raises change notification through the base class so bound
''' views refresh.
''' </summary>
Public Class EcranParametrageModele
    Inherits BaseModeleParametrage
    Public Event MenuChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private _entete As String
    Public Property Entete() As String
        Get
            Return _entete
        End Get
        Set(ByVal value As String)
            _entete = value
            OnPropertyChanged("Entete")
        End Set
    End Property

    ''' <summary>
    ''' Starts collapsed, so the menu panel stays hidden until AfficheMenu is called.
    ''' </summary>
    Private _menuVisibility As Visibility = Visibility.Collapsed
    Public Property MenuVisibility() As Visibility
        Get
            Return _menuVisibility
        End Get
        Set(ByVal value As Visibility)
            _menuVisibility = value
            OnPropertyChanged("MenuVisibility")
        End Set
    End Property

    Private _listeMenus As New List(Of MenuModele)
    Public Property ListeMenus() As List(Of MenuModele)
        Get
            Return _listeMenus
        End Get
        Set(ByVal value As List(Of MenuModele))
            _listeMenus = value
            ' Notification fires only when the whole list is replaced, not when items are added to
            ' or removed from it.
            OnPropertyChanged("ListeMenus")
        End Set
    End Property

    Private _menuX As MenuModele
    Public Property MenuX() As MenuModele
        Get
            Return _menuX
        End Get
        Set(ByVal value As MenuModele)
            ' Selecting a menu first collapses the grid of every listed menu, then shows the new
            ' one, so at most one listed grid is visible; setting Nothing leaves them all hidden,
            ' and a selected menu that is not in the list is still made visible.
            _menuX = value
            OnPropertyChanged("MenuX")
            If Not IsNothing(ListeMenus) Then
                For Each l As MenuModele In ListeMenus
                    l.GridVisibility = Visibility.Collapsed
                Next
            End If
            If Not IsNothing(MenuX) Then
                _menuX.GridVisibility = Visibility.Visible
            End If
        End Set
    End Property

    Friend Sub CacherMenu()
        Me.MenuVisibility = Visibility.Collapsed
    End Sub

    Friend Sub AfficheMenu()
        Me.MenuVisibility = Visibility.Visible
    End Sub
End Class
