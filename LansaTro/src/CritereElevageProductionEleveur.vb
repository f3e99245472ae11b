''' <summary>
''' Maps the CRITERE_ELEVAGE_PRODUCTION_ELEVEUR table.
''' </summary>
<Table(Name:="CRITERE_ELEVAGE_PRODUCTION_ELEVEUR")>
Public Class CritereElevageProductionEleveur
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_critere_elevage As Integer

    ''' <summary>
    ''' Seven primary-key columns, as in the economic Eleveur table but keyed on
    ''' Code_critere_elevage; only the full combination identifies a row.
    ''' </summary>
    <Column(Storage:="_Code_critere_elevage", IsPrimaryKey:=True)>
    Public Property Code_critere_elevage() As Integer
        Get
            Return _Code_critere_elevage
        End Get
        Set(ByVal value As Integer)
            ' Notifies only on a real change per IsEquals; every key column and Valeur follow the
            ' same pattern.
            If Not IsEquals(_Code_critere_elevage, value) Then
                _Code_critere_elevage = value
                OnPropertyChanged("Code_critere_elevage")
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

    ''' <summary>
    ''' With Code_region_user and Code_user in the key, identical criterion, level, production and
    ''' breed codes can hold a separate Valeur per user pair.
    ''' </summary>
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

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' Unlike the other columns, Statut is stored with no comparison and no PropertyChanged.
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

    Private _Valeur As Nullable(Of Single)

    ''' <summary>
    ''' Nullable so the row may exist without a value; Nothing is handed unchanged to the item by
    ''' GetCritereCommun.
    ''' </summary>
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

    Private _CritereX As EntityRef(Of CritereElevage)

    ''' <summary>
    ''' Association through Code_critere_elevage; GetCritereCommun dereferences it, so it must be
    ''' loaded or assigned first.
    ''' </summary>
    <Association(Storage:="_CritereX", ThisKey:="Code_critere_elevage")>
    Public Property CritereX() As CritereElevage
        Get
            Return _CritereX.Entity
        End Get
        Set(ByVal value As CritereElevage)
            _CritereX.Entity = value
            ' Copies the criterion code straight into the field, skipping the notifying setter; a
            ' Nothing assignment leaves the code.
            If Not IsNothing(value) Then _Code_critere_elevage = value.Code_critere_elevage
        End Set
    End Property

    ''' <summary>
    ''' Starts from CritereX.GetCritereCommun and overlays this row's level, breed and value, so
    ''' those three come from this row while the rest comes from the criterion; throws
    ''' NullReferenceException if CritereX is Nothing.
    ''' </summary>
    Friend Function GetCritereCommun() As CritereCommunEleveur
        Dim item As CritereCommunEleveur = CritereX.GetCritereCommun()
        item.Code_niveau = Code_niveau
        item.Code_race = Code_race
        ' Example: Code_niveau 3, Code_race 9 and Valeur 1.2 yield an item with 3, 9 and 1.2;
        ' Code_eleveur, Code_production, Code_user and Code_region_user are not carried.
        item.Valeur = Valeur
        Return item
    End Function

End Class
