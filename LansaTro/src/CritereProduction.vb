''' <summary>
''' Maps the CRITERE_PRODUCTION table.
''' </summary>
<Table(Name:="CRITERE_PRODUCTION")>
Public Class CritereProduction
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only the setters of the three key columns raise this event; setting CritereX or Statut
    ''' raises nothing.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_critere As Integer

    ''' <summary>
    ''' Code_critere, Code_production and Code_type_ration together form the composite primary key,
    ''' so one row exists per criterion, production and ration type.
    ''' </summary>
    <Column(Storage:="_Code_critere", IsPrimaryKey:=True)>
    Public Property Code_critere() As Integer
        Get
            Return _Code_critere
        End Get
        Set(ByVal value As Integer)
            ' The field changes and the event fires only when IsEquals reports a difference, so
            ' assigning the current value again raises no notification.
            If Not IsEquals(_Code_critere, value) Then
                _Code_critere = value
                OnPropertyChanged("Code_critere")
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

    Private _Code_type_ration As Nullable(Of Integer)

    ''' <summary>
    ''' This key column is nullable, unlike the other two key columns.
    ''' </summary>
    <Column(Storage:="_Code_type_ration", IsPrimaryKey:=True)>
    Public Property Code_type_ration() As Nullable(Of Integer)
        Get
            Return _Code_type_ration
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_type_ration, value) Then
                _Code_type_ration = value
                OnPropertyChanged("Code_type_ration")
            End If
        End Set
    End Property

    Private _CritereX As EntityRef(Of Critere)

    ''' <summary>
    ''' The link to Critere goes through Code_critere.
    ''' </summary>
    <Association(Storage:="_CritereX", ThisKey:="Code_critere")>
    Public Property CritereX() As Critere
        Get
            Return _CritereX.Entity
        End Get
        Set(ByVal value As Critere)
            _CritereX.Entity = value
            ' The code is written to the backing field, so Code_critere changes without a
            ' PropertyChanged notification; assigning Nothing clears the link but keeps the
            ' previous code.
            If Not IsNothing(value) Then _Code_critere = value.Code_critere
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Statut is assigned without comparison and without notification.
            _Statut = value
        End Set
    End Property

End Class
