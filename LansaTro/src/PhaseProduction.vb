''' <summary>
''' Maps the PHASE_PRODUCTION table.
''' </summary>
<Table(Name:="PHASE_PRODUCTION")>
Public Class PhaseProduction
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the three key setters; assigning PhaseX changes Code_phase without raising
    ''' it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' Code_application_jalvelio, Code_phase and Code_production together form the composite key,
    ''' so a row is identified only by all three values.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    Private _Code_phase As Integer

    <Column(Storage:="_Code_phase", IsPrimaryKey:=True)>
    Public Property Code_phase() As Integer
        Get
            Return _Code_phase
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_phase, value) Then
                _Code_phase = value
                OnPropertyChanged("Code_phase")
            End If
        End Set
    End Property

    Private _Code_production As Integer

    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_production, value) Then
                _Code_production = value
                OnPropertyChanged("Code_production")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the deferred link to the Phase row; the Code_phase key column stays the source of
    ''' truth in the table.
    ''' </summary>
    Private _PhaseX As EntityRef(Of Phase)

    ''' <summary>
    ''' ThisKey ties the link to this row's Code_phase, which is matched against Phase's primary key
    ''' because no OtherKey is given.
    ''' </summary>
    <Association(Storage:="_PhaseX", ThisKey:="Code_phase")>
    Public Property PhaseX() As Phase
        Get
            Return _PhaseX.Entity
        End Get
        Set(ByVal value As Phase)
            _PhaseX.Entity = value
            ' Writes the field, not the property, so no PropertyChanged fires for Code_phase;
            ' assigning Nothing clears the link but keeps the old Code_phase. Example: assigning a
            ' Phase whose Code_phase is 4 sets this row's Code_phase to 4.
            If Not IsNothing(value) Then _Code_phase = value.Code_phase
        End Set
    End Property

End Class
