''' <summary>
''' Display state of a list item: selected, visible and editable. The screens bind to it, so each
''' change is notified.
''' </summary>
Public Class Etat
    Implements INotifyPropertyChanged
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _estSelectionne As Boolean = False
    Private _visible As Visibility = Visibility.Visible
    Private _estActive As Boolean = True

    Public Property EstSelectionne() As Boolean
        Get
            Return _estSelectionne
        End Get
        Set(ByVal value As Boolean)
            _estSelectionne = value
            OnPropertyChanged("EstSelectionne")
        End Set
    End Property

    Public Property Visible() As Visibility
        Get
            Return _visible
        End Get
        Set(ByVal value As Visibility)
            _visible = value
            OnPropertyChanged("Visible")
        End Set
    End Property

    Public Property EstActive() As Boolean
        Get
            Return _estActive
        End Get
        Set(ByVal value As Boolean)
            _estActive = value
            OnPropertyChanged("EstActive")
        End Set
    End Property

    ''' <summary>
    ''' Back to the state of a new item: not selected, visible and active.
    ''' </summary>
    Public Sub NettoyerEtat()
        EstSelectionne = False
        Visible = Visibility.Visible
        EstActive = True
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Return New Etat With {._estSelectionne = _estSelectionne, ._visible = _visible, ._estActive = _estActive}
    End Function
End Class
