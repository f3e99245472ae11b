''' <summary>
''' Maps the PARAMETRE_ATELIER_ELEVAGE table.
''' </summary>
<Table(Name:="PARAMETRE_ATELIER_ELEVAGE")>
Public Class ParametreAtelierElevage
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_parametre As Integer

    ''' <summary>
    ''' First of five primary-key columns. A row is identified by parameter, Atelier, Code_eleveur,
    ''' Code_user and Code_region_user together, and EstEgal compares all five.
    ''' </summary>
    <Column(Storage:="_Code_parametre", IsPrimaryKey:=True)>
    Public Property Code_parametre() As Integer
        Get
            Return _Code_parametre
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_parametre, value) Then
                _Code_parametre = value
                OnPropertyChanged("Code_parametre")
            End If
        End Set
    End Property

    Private _Code_atelier As Integer

    <Column(Storage:="_Code_atelier", IsPrimaryKey:=True)>
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

    Private _Code_eleveur As Integer

    <Column(Storage:="_Code_eleveur", IsPrimaryKey:=True)>
    Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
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

    ''' <summary>
    ''' Nullable, so a row can exist without a value. The setter notifies only when IsEquals reports
    ''' a change.
    ''' </summary>
    Private _Valeur As Nullable(Of Single)

    <Column(Storage:="_Valeur", CanBeNull:=True)>
    Public Property Valeur() As Nullable(Of Single)
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Stored without comparison or notification, unlike the other columns.
            _Statut = value
        End Set
    End Property

    Private _ParametreX As EntityRef(Of Parametre)

    ''' <summary>
    ''' Joined on Code_parametre through ThisKey. ParametreX has no Column attribute, so EstEgal
    ''' does not compare the referenced entity.
    ''' </summary>
    <Association(Storage:="_ParametreX", ThisKey:="Code_parametre")>
    Public Property ParametreX() As Parametre
        Get
            Return _ParametreX.Entity
        End Get
        Set(ByVal value As Parametre)
            _ParametreX.Entity = value
            ' The field is written directly, so the key follows the referenced Parametre without
            ' raising PropertyChanged for Code_parametre. Assigning Nothing clears the reference
            ' but keeps the current key.
            If Not IsNothing(value) Then _Code_parametre = value.Code_parametre
        End Set
    End Property

    Public Sub CopyFrom(ByRef origin As ParametreAtelierElevage)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' ParametreX is writable and is copied too, so when origin holds a referenced
                    ' Parametre its setter also rewrites _Code_parametre from it. Copy failures
                    ' are swallowed for each property, and a null origin changes nothing.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As ParametreAtelierElevage) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Compares the seven Column properties through the shared Equals. Two rows with the
            ' same five keys and Statut but Valeur 1.5 against Nothing give False.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

End Class
