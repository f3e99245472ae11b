''' <summary>
''' Maps the PERIODE_ENGRAISSEMENT table.
''' </summary>
<Table(Name:="PERIODE_ENGRAISSEMENT")>
Public Class PeriodeEngraissement
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the setters of the mapped properties below, after a stored value changes;
    ''' EstSelectionnePeriodeEngraissement, EstUnique and Plan_engraissement are auto-properties and
    ''' raise nothing.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Takes the property name as a literal string, so renaming a property means also updating the
    ''' string that its setter passes here.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' The sender is this row; RaiseEvent does nothing when no handler is attached.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_periode_engraissement As Integer

    ''' <summary>
    ''' Storage names the backing field, so LINQ to SQL fills the field directly when it loads rows
    ''' and no PropertyChanged fires for loaded values; this key alone identifies a period row.
    ''' </summary>
    <Column(Storage:="_Code_periode_engraissement", IsPrimaryKey:=True)>
    Public Property Code_periode_engraissement() As Integer
        Get
            Return _Code_periode_engraissement
        End Get
        Set(ByVal value As Integer)
            ' The field is written before OnPropertyChanged, so a handler that reads the property
            ' sees the new value; when IsEquals reports no difference, nothing is written and no
            ' event fires.
            If Not IsEquals(_Code_periode_engraissement, value) Then
                _Code_periode_engraissement = value
                OnPropertyChanged("Code_periode_engraissement")
            End If
        End Set
    End Property

    Private _Affiche As Boolean

    <Column(Storage:="_Affiche")>
    Public Property Affiche() As Boolean
        Get
            Return _Affiche
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Affiche, value) Then
                _Affiche = value
                OnPropertyChanged("Affiche")
            End If
        End Set
    End Property

    Private _Disabled As Boolean

    <Column(Storage:="_Disabled")>
    Public Property Disabled() As Boolean
        Get
            Return _Disabled
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Disabled, value) Then
                _Disabled = value
                OnPropertyChanged("Disabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no Column attribute, so it is never read from or written to the table; it lives only on
    ''' the object and raises no PropertyChanged.
    ''' </summary>
    Public Property EstSelectionnePeriodeEngraissement As Boolean

    ''' <summary>
    ''' Also unmapped and silent, like EstSelectionnePeriodeEngraissement.
    ''' </summary>
    Public Property EstUnique As Boolean

    Private _GMQ As Single

    <Column(Storage:="_GMQ")>
    Public Property GMQ() As Single
        Get
            Return _GMQ
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_GMQ, value) Then
                _GMQ = value
                OnPropertyChanged("GMQ")
            End If
        End Set
    End Property

    Private _PV As Single

    <Column(Storage:="_PV")>
    Public Property PV() As Single
        Get
            Return _PV
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_PV, value) Then
                _PV = value
                OnPropertyChanged("PV")
            End If
        End Set
    End Property

    Private _Par_defaut As Boolean

    <Column(Storage:="_Par_defaut")>
    Public Property Par_defaut() As Boolean
        Get
            Return _Par_defaut
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Par_defaut, value) Then
                _Par_defaut = value
                OnPropertyChanged("Par_defaut")
            End If
        End Set
    End Property

    Private _Ration_biphase As Boolean

    <Column(Storage:="_Ration_biphase")>
    Public Property Ration_biphase() As Boolean
        Get
            Return _Ration_biphase
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Ration_biphase, value) Then
                _Ration_biphase = value
                OnPropertyChanged("Ration_biphase")
            End If
        End Set
    End Property

    ''' <summary>Whether the period offers a fattening plan (PERIODE_ENGRAISSEMENT column).</summary>
    <Column(Storage:="_Plan_engraissement")>
    Public Property Plan_engraissement As Boolean

End Class
