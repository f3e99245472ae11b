''' <summary>
''' Maps the ABAQUE_CROISSANCE table.
''' </summary>
<Table(Name:="ABAQUE_CROISSANCE")>
Public Class AbaqueCroissance
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by each setter except Statut's, with the property name as a string literal, so
    ''' renaming a property means renaming its literal too.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_niveau, Code_production, Code_race and Mois are all marked IsPrimaryKey, so a row is
    ''' identified by the four together.
    ''' </summary>
    Private _Code_niveau As Integer

    <Column(Storage:="_Code_niveau", IsPrimaryKey:=True)>
    Public Property Code_niveau() As Integer
        Get
            Return _Code_niveau
        End Get
        Set(ByVal value As Integer)
            ' The field is written and the change announced only when IsEquals returns False, so
            ' assigning the current value raises no PropertyChanged.
            If Not IsEquals(_Code_niveau, value) Then
                _Code_niveau = value
                OnPropertyChanged("Code_niveau")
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

    Private _Code_race As Integer

    <Column(Storage:="_Code_race", IsPrimaryKey:=True)>
    Public Property Code_race() As Integer
        Get
            Return _Code_race
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_race, value) Then
                _Code_race = value
                OnPropertyChanged("Code_race")
            End If
        End Set
    End Property

    Private _Mois As Integer

    <Column(Storage:="_Mois", IsPrimaryKey:=True)>
    Public Property Mois() As Integer
        Get
            Return _Mois
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Mois, value) Then
                _Mois = value
                OnPropertyChanged("Mois")
            End If
        End Set
    End Property

    Private _Poids As Single

    <Column(Storage:="_Poids")>
    Public Property Poids() As Single
        Get
            Return _Poids
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Poids, value) Then
                _Poids = value
                OnPropertyChanged("Poids")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties, Statut is nullable and its setter neither compares nor raises
    ''' PropertyChanged, so bound views are not told when it changes.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property of origin onto this instance through its setter; when
    ''' origin is Nothing, nothing is copied.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As AbaqueCroissance)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                ' Each property has its own Try, so one failing SetValue or GetValue skips only
                ' that property and the loop goes on with the rest.
                Try
                    ' Copied values pass through the setters, so PropertyChanged fires for each
                    ' property whose value differs, except Statut.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
