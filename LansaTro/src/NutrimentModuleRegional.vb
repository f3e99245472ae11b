''' <summary>
''' Maps the NUTRIMENT_MODULE_REGIONAL table.
''' </summary>
<Table(Name:="NUTRIMENT_MODULE_REGIONAL")>
Public Class NutrimentModuleRegional
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Called by the setters of the mapped scalar columns only; the Unite_mesureX setter does not
    ''' raise it.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_module_regional As Integer

    ''' <summary>
    ''' The key is the pair of regional module and nutrient, so each nutrient appears at most once
    ''' per module; unit, coefficient and display order are plain columns that can be edited without
    ''' changing the row's identity.
    ''' </summary>
    <Column(Storage:="_Code_module_regional", IsPrimaryKey:=True)>
    Public Property Code_module_regional() As Integer
        Get
            Return _Code_module_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_module_regional, value) Then
                _Code_module_regional = value
                OnPropertyChanged("Code_module_regional")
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

    Private _Code_unite_mesure As Integer

    <Column(Storage:="_Code_unite_mesure")>
    Public Property Code_unite_mesure() As Integer
        Get
            Return _Code_unite_mesure
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_unite_mesure, value) Then
                _Code_unite_mesure = value
                OnPropertyChanged("Code_unite_mesure")
            End If
        End Set
    End Property

    Private _Coeff_correspondance As Single

    ''' <summary>
    ''' A plain Single, not nullable, so a new entity holds 0 until it is set or loaded.
    ''' </summary>
    <Column(Storage:="_Coeff_correspondance")>
    Public Property Coeff_correspondance() As Single
        Get
            Return _Coeff_correspondance
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Coeff_correspondance, value) Then
                _Coeff_correspondance = value
                OnPropertyChanged("Coeff_correspondance")
            End If
        End Set
    End Property

    Private _Ordre_affichage As Integer

    <Column(Storage:="_Ordre_affichage")>
    Public Property Ordre_affichage() As Integer
        Get
            Return _Ordre_affichage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Ordre_affichage, value) Then
                _Ordre_affichage = value
                OnPropertyChanged("Ordre_affichage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EntityRef is a structure, so an unassigned field holds no entity and the getter returns
    ''' Nothing until LINQ to SQL loads the unit or a caller sets it.
    ''' </summary>
    Private _Unite_mesureX As EntityRef(Of UniteMesure)

    ''' <summary>
    ''' The unit is found through the foreign key column Code_unite_mesure, so this property and
    ''' Code_unite_mesure have to agree.
    ''' </summary>
    <Association(Storage:="_Unite_mesureX", ThisKey:="Code_unite_mesure")>
    Public Property Unite_mesureX() As UniteMesure
        Get
            Return _Unite_mesureX.Entity
        End Get
        Set(ByVal value As UniteMesure)
            _Unite_mesureX.Entity = value
            ' Writes the backing field directly, so no PropertyChanged fires for
            ' Code_unite_mesure, and assigning Nothing clears the linked unit but leaves the code
            ' as it was. Example: setting a unit whose Code_unite_mesure is 3 makes
            ' Code_unite_mesure read 3.
            If Not IsNothing(value) Then _Code_unite_mesure = value.Code_unite_mesure
        End Set
    End Property

End Class
