''' <summary>
''' Maps the DONNEE_ANIMAL_EPUISETTE table.
''' </summary>
<Table(Name:="DONNEE_ANIMAL_EPUISETTE")>
Public Class DonneeAnimalEpuisette
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged from each setter except the one of Statut, and only when the new
    ''' value differs from the stored one.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed must spell the property exactly, because bindings match change notices by
    ''' that string; a renamed property with an old string would stop refreshing its views without
    ''' any error.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' LINQ to SQL reads and writes this field directly through the Storage name, so loading a row
    ''' from the table fills the fields without going through the setters and raises no change
    ''' notice.
    ''' </summary>
    Private _Date_vente As Nullable(Of Date)

    <Column(Storage:="_Date_vente", CanBeNull:=True)>
    Public Property Date_vente() As Nullable(Of Date)
        Get
            Return _Date_vente
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' When IsEquals reports the two values equal, the field is left as it is and nothing
            ' is raised, so repeating one value notifies listeners only for the first change.
            If Not IsEquals(_Date_vente, value) Then
                _Date_vente = value
                OnPropertyChanged("Date_vente")
            End If
        End Set
    End Property

    Private _Date_debut As Nullable(Of Date)

    <Column(Storage:="_Date_debut", CanBeNull:=True)>
    Public Property Date_debut() As Nullable(Of Date)
        Get
            Return _Date_debut
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_debut, value) Then
                _Date_debut = value
                OnPropertyChanged("Date_debut")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Valider needs this code to be neither Nothing nor empty; its mapping has no CanBeNull,
    ''' unlike the nullable columns.
    ''' </summary>
    Private _Code_animal As String

    <Column(Storage:="_Code_animal")>
    Public Property Code_animal() As String
        Get
            Return _Code_animal
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Code_animal, value) Then
                _Code_animal = value
                OnPropertyChanged("Code_animal")
            End If
        End Set
    End Property

    Private _Code_epuisette As Integer

    ''' <summary>
    ''' This is one of four key columns, with Code_region_user, Code_user and Numero; the mapping
    ''' treats the four together as the key, so rows are told apart by all four values.
    ''' </summary>
    <Column(Storage:="_Code_epuisette", IsPrimaryKey:=True)>
    Public Property Code_epuisette() As Integer
        Get
            Return _Code_epuisette
        End Get
        Set(ByVal value As Integer)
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

    ''' <summary>
    ''' CalculerGMQ reads this as a number of days; a missing, zero or negative value makes it skip
    ''' the calculation, which also keeps it from dividing by zero.
    ''' </summary>
    Private _Duree_presence As Nullable(Of Integer)

    <Column(Storage:="_Duree_presence", CanBeNull:=True)>
    Public Property Duree_presence() As Nullable(Of Integer)
        Get
            Return _Duree_presence
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Duree_presence, value) Then
                _Duree_presence = value
                OnPropertyChanged("Duree_presence")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held in grams per day; CalculerGMQ writes it through the setter, so a recalculation notifies
    ''' bound views just as an edit does.
    ''' </summary>
    Private _GMQ As Nullable(Of Single)

    <Column(Storage:="_GMQ", CanBeNull:=True)>
    Public Property GMQ() As Nullable(Of Single)
        Get
            Return _GMQ
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_GMQ, value) Then
                _GMQ = value
                OnPropertyChanged("GMQ")
            End If
        End Set
    End Property

    Private _Numero As Integer

    <Column(Storage:="_Numero", IsPrimaryKey:=True)>
    Public Property Numero() As Integer
        Get
            Return _Numero
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Numero, value) Then
                _Numero = value
                OnPropertyChanged("Numero")
            End If
        End Set
    End Property

    Private _Poids_carcasse As Nullable(Of Single)

    <Column(Storage:="_Poids_carcasse", CanBeNull:=True)>
    Public Property Poids_carcasse() As Nullable(Of Single)
        Get
            Return _Poids_carcasse
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Poids_carcasse, value) Then
                _Poids_carcasse = value
                OnPropertyChanged("Poids_carcasse")
            End If
        End Set
    End Property

    Private _Poids_debut As Nullable(Of Single)

    <Column(Storage:="_Poids_debut", CanBeNull:=True)>
    Public Property Poids_debut() As Nullable(Of Single)
        Get
            Return _Poids_debut
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Poids_debut, value) Then
                _Poids_debut = value
                OnPropertyChanged("Poids_debut")
            End If
        End Set
    End Property

    Private _Poids_vente As Nullable(Of Single)

    <Column(Storage:="_Poids_vente", CanBeNull:=True)>
    Public Property Poids_vente() As Nullable(Of Single)
        Get
            Return _Poids_vente
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Poids_vente, value) Then
                _Poids_vente = value
                OnPropertyChanged("Poids_vente")
            End If
        End Set
    End Property

    Private _Rendement As Nullable(Of Single)

    <Column(Storage:="_Rendement", CanBeNull:=True)>
    Public Property Rendement() As Nullable(Of Single)
        Get
            Return _Rendement
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Rendement, value) Then
                _Rendement = value
                OnPropertyChanged("Rendement")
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
            ' Unlike the other setters, this one neither compares the values nor calls
            ' OnPropertyChanged, so views bound to Statut do not learn of a change.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Daily gain in grams from the two weights in kilograms over the days of presence; it stays as
    ''' it was while one of them is missing or the duration is not positive.
    ''' </summary>
    Public Sub CalculerGMQ()
        ' For example, 25 kg at the start, 115 kg at the sale and 120 days give (115 - 25) * 1000
        ' / 120 = 750 g per day. A missing duration counts as 0 here and so fails the test.
        If Poids_debut.HasValue AndAlso Poids_vente.HasValue AndAlso Duree_presence.GetValueOrDefault > 0 Then
            GMQ = (Poids_vente.Value - Poids_debut.Value) * 1000 / Duree_presence.Value
        End If
    End Sub

    ''' <summary>
    ''' A row is complete when the animal code and every weight and duration are filled in.
    ''' </summary>
    Public Function Valider() As Boolean
        ' Only the presence of each value is checked, so zeros pass; GMQ, the dates and Statut are
        ' not required, so a row can be valid before CalculerGMQ has run.
        Return Not String.IsNullOrEmpty(Code_animal) AndAlso Poids_debut.HasValue AndAlso Poids_vente.HasValue AndAlso
               Poids_carcasse.HasValue AndAlso Rendement.HasValue AndAlso Duree_presence.HasValue
    End Function

End Class
