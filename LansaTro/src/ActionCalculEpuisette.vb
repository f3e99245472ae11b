''' <summary>
''' Maps the ACTION_CALCUL_EPUISETTE table.
''' </summary>
<Table(Name:="ACTION_CALCUL_EPUISETTE")>
Public Class ActionCalculEpuisette
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by each notifying setter after a real change, so bindings and other listeners learn
    ''' which column's value moved.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so setters may call this before
    ''' anything is bound. The name passed must match the property name exactly for bindings to pick
    ''' it up.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This is one part of a four-column composite key; LINQ to SQL identifies a row only by all
    ''' four values together. Because Storage names this field, rows loaded from the database fill
    ''' it directly, so no PropertyChanged fires during loading.
    ''' </summary>
    Private _Code_epuisette As Integer

    <Column(Storage:="_Code_epuisette", IsPrimaryKey:=True)>
    Public Property Code_epuisette() As Integer
        Get
            Return _Code_epuisette
        End Get
        Set(ByVal value As Integer)
            ' Assigning a value that IsEquals reports as equal is skipped, so no event fires and
            ' nothing is signalled as changed.
            If Not IsEquals(_Code_epuisette, value) Then
                _Code_epuisette = value
                OnPropertyChanged("Code_epuisette")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Code_action_calcul As Integer

    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)>
    Public Property Code_action_calcul() As Integer
        Get
            Return _Code_action_calcul
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_action_calcul, value) Then
                _Code_action_calcul = value
                OnPropertyChanged("Code_action_calcul")
            End If
        End Set
    End Property

End Class
