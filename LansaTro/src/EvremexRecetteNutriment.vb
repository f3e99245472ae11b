''' <summary>
''' Maps the EVREMEX_RECETTE_NUTRIMENT table.
''' </summary>
<Table(Name:="EVREMEX_RECETTE_NUTRIMENT")>
Public Class EvremexRecetteNutriment
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only PropertyChanged is offered here; unlike the regional classes there is no ElementChanged
    ''' event.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_evremex_recette As Integer

    ''' <summary>
    ''' Four columns form the primary key: recipe, nutrient, user region and user codes together
    ''' identify a row.
    ''' </summary>
    <Column(Storage:="_Code_evremex_recette", IsPrimaryKey:=True)>
    Public Property Code_evremex_recette() As Integer
        Get
            Return _Code_evremex_recette
        End Get
        Set(ByVal value As Integer)
            ' A value equal to the current one, by IsEquals, is neither stored nor announced.
            If Not IsEquals(_Code_evremex_recette, value) Then
                _Code_evremex_recette = value
                OnPropertyChanged("Code_evremex_recette")
            End If
        End Set
    End Property

    Private _Code_nutriment As Integer

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
    Public Property Code_nutriment() As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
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
    ''' EntityRef holds the related Nutriment; with ThisKey only, LINQ to SQL matches Code_nutriment
    ''' against the Nutriment primary key.
    ''' </summary>
    Private _NutrimentX As EntityRef(Of Nutriment)

    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")>
    Public Property NutrimentX() As Nutriment
        Get
            Return _NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)
            _NutrimentX.Entity = value
            ' The setter writes _Code_nutriment directly, bypassing the Code_nutriment setter, so
            ' no PropertyChanged is raised for the key; assigning Nothing clears the reference but
            ' leaves the code as it was.
            If Not IsNothing(value) Then _Code_nutriment = value.Code_nutriment
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Statut changes are stored without comparison or notification.
            _Statut = value
        End Set
    End Property

    Private _Valeur As Nullable(Of Single)

    <Column(Storage:="_Valeur", CanBeNull:=True)>
    Public Property Valeur() As Nullable(Of Single)
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Nullable(Of Single))
            ' Valeur may be Nothing, as the column allows nulls; GetListeNutriments copies it
            ' unchanged from the formula nutrient row.
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    Private _NutrimentModuleRegionalX As EntityRef(Of NutrimentModuleRegional)

    ''' <summary>
    ''' The join uses Code_nutriment alone, so it does not pick a regional module;
    ''' GetListeNutriments assigns this property itself from a query restricted to module 1 and then
    ''' sorts on its Ordre_affichage.
    ''' </summary>
    <Association(Storage:="_NutrimentModuleRegionalX", ThisKey:="Code_nutriment", OtherKey:="Code_nutriment")>
    Public Property NutrimentModuleRegionalX() As NutrimentModuleRegional
        Get
            Return _NutrimentModuleRegionalX.Entity
        End Get
        Set(ByVal value As NutrimentModuleRegional)
            _NutrimentModuleRegionalX.Entity = value
            ' This setter shares _Code_nutriment with NutrimentX, so assigning either related
            ' entity changes the nutrient code used by both associations.
            If Not IsNothing(value) Then _Code_nutriment = value.Code_nutriment
        End Set
    End Property

End Class
