''' <summary>
''' Maps the CRITERE_ELEVAGE_PRODUCTION_REFERENCE table.
''' </summary>
<Table(Name:="CRITERE_ELEVAGE_PRODUCTION_REFERENCE")>
Public Class CritereElevageProductionReference
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_critere_elevage As Integer

    ''' <summary>
    ''' Four key columns (criterion, level, production and breed); the row holds reference, minimum
    ''' and maximum for that combination.
    ''' </summary>
    <Column(Storage:="_Code_critere_elevage", IsPrimaryKey:=True)>
    Public Property Code_critere_elevage() As Integer
        Get
            Return _Code_critere_elevage
        End Get
        Set(ByVal value As Integer)
            ' PropertyChanged fires only when IsEquals reports a change, which keeps CopyFrom from
            ' notifying for unchanged fields.
            If Not IsEquals(_Code_critere_elevage, value) Then
                _Code_critere_elevage = value
                OnPropertyChanged("Code_critere_elevage")
            End If
        End Set
    End Property

    Private _Code_niveau As Integer

    <Column(Storage:="_Code_niveau", IsPrimaryKey:=True)>
    Public Property Code_niveau() As Integer
        Get
            Return _Code_niveau
        End Get
        Set(ByVal value As Integer)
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

    ''' <summary>
    ''' These five properties carry no Column attribute, so LINQ to SQL neither loads nor saves
    ''' them; they are in-memory values with no change notification.
    ''' </summary>
    Public Property EstCheckBox As Boolean

    Public Property EstComboBox As Boolean

    Public Property EstTextBox As Boolean

    Public Property IndexComboBox As Integer

    ''' <summary>
    ''' CopyFrom copies these five as well, since they are public and writable.
    ''' </summary>
    Public Property IsEnabled As Boolean

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' Stored without comparison or PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    Private _Valeur_max As Nullable(Of Single)

    ''' <summary>
    ''' Nullable like Valeur_min and Valeur_ref; each of the three may be Nothing on its own.
    ''' </summary>
    <Column(Storage:="_Valeur_max", CanBeNull:=True)>
    Public Property Valeur_max() As Nullable(Of Single)
        Get
            Return _Valeur_max
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Valeur_max, value) Then
                _Valeur_max = value
                OnPropertyChanged("Valeur_max")
            End If
        End Set
    End Property

    Private _Valeur_min As Nullable(Of Single)

    <Column(Storage:="_Valeur_min", CanBeNull:=True)>
    Public Property Valeur_min() As Nullable(Of Single)
        Get
            Return _Valeur_min
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Valeur_min, value) Then
                _Valeur_min = value
                OnPropertyChanged("Valeur_min")
            End If
        End Set
    End Property

    Private _Valeur_ref As Nullable(Of Single)

    <Column(Storage:="_Valeur_ref", CanBeNull:=True)>
    Public Property Valeur_ref() As Nullable(Of Single)
        Get
            Return _Valeur_ref
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Valeur_ref, value) Then
                _Valeur_ref = value
                OnPropertyChanged("Valeur_ref")
            End If
        End Set
    End Property

    Private _CritereX As EntityRef(Of CritereElevage)

    ''' <summary>
    ''' Association through Code_critere_elevage; GetCritereCommun needs it set.
    ''' </summary>
    <Association(Storage:="_CritereX", ThisKey:="Code_critere_elevage")>
    Public Property CritereX() As CritereElevage
        Get
            Return _CritereX.Entity
        End Get
        Set(ByVal value As CritereElevage)
            _CritereX.Entity = value
            ' Copies the entity's code into the field directly, with no notification; Nothing
            ' leaves the code unchanged.
            If Not IsNothing(value) Then _Code_critere_elevage = value.Code_critere_elevage
        End Set
    End Property

    ''' <summary>
    ''' Copies each public writable property of origin through its setter, including CritereX and
    ''' the five unmapped properties; a Nothing origin changes nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As CritereElevageProductionReference)
        If Not IsNothing(origin) Then
            ' Property order from GetProperties is not fixed, so CritereX and Code_critere_elevage
            ' may be set in either order; when origin's code matches its entity the result is the
            ' same.
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' An exception from any single get or set is swallowed, so the remaining
                    ' properties are still copied.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Throws NullReferenceException if CritereX is Nothing; otherwise overlays this row's level,
    ''' breed and three values on the criterion's item.
    ''' </summary>
    Friend Function GetCritereCommun() As CritereCommunEleveur
        Dim item As CritereCommunEleveur = CritereX.GetCritereCommun()
        item.Code_niveau = Code_niveau
        item.Code_race = Code_race
        item.Valeur_ref = Valeur_ref
        item.Valeur_min = Valeur_min
        ' Example: Code_niveau 1, Code_race 6, Valeur_min 0.5, Valeur_ref 1 and Valeur_max 2 give
        ' an item with those five; the unmapped properties and Code_production are not passed.
        item.Valeur_max = Valeur_max
        Return item
    End Function

End Class
