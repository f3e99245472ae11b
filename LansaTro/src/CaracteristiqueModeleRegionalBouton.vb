''' <summary>
''' Maps the CARACTERISTIQUE_MODELE_REGIONAL_BOUTON table.
''' </summary>
<Table(Name:="CARACTERISTIQUE_MODELE_REGIONAL_BOUTON")>
Public Class CaracteristiqueModeleRegionalBouton
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_bouton As Integer

    ''' <summary>
    ''' Six columns carry IsPrimaryKey: Code_bouton, Code_illustration, Code_modele_regional,
    ''' Code_region, No_page and Code_caracteristique. A row is identified only by all six together,
    ''' so each must be set before the object is inserted or matched to an existing row.
    ''' </summary>
    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return _Code_bouton
        End Get
        Set(ByVal value As Integer)
            ' The field changes and PropertyChanged fires only when IsEquals finds the value
            ' different. The other key setters below work the same way.
            If Not IsEquals(_Code_bouton, value) Then
                _Code_bouton = value
                OnPropertyChanged("Code_bouton")
            End If
        End Set
    End Property

    Private _Code_illustration As Integer

    <Column(Storage:="_Code_illustration", IsPrimaryKey:=True)>
    Public Property Code_illustration() As Integer
        Get
            Return _Code_illustration
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_illustration, value) Then
                _Code_illustration = value
                OnPropertyChanged("Code_illustration")
            End If
        End Set
    End Property

    Private _Code_modele_regional As Integer

    <Column(Storage:="_Code_modele_regional", IsPrimaryKey:=True)>
    Public Property Code_modele_regional() As Integer
        Get
            Return _Code_modele_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_modele_regional, value) Then
                _Code_modele_regional = value
                OnPropertyChanged("Code_modele_regional")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _No_page As Integer

    <Column(Storage:="_No_page", IsPrimaryKey:=True)>
    Public Property No_page() As Integer
        Get
            Return _No_page
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_page, value) Then
                _No_page = value
                OnPropertyChanged("No_page")
            End If
        End Set
    End Property

    Private _Code_caracteristique As Integer

    ''' <summary>
    ''' Code_caracteristique is both a key column and the ThisKey of the CaracteristiqueX
    ''' association, so the key and the related Caracteristique are found through the same value.
    ''' </summary>
    <Column(Storage:="_Code_caracteristique", IsPrimaryKey:=True)>
    Public Property Code_caracteristique() As Integer
        Get
            Return _Code_caracteristique
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_caracteristique, value) Then
                _Code_caracteristique = value
                OnPropertyChanged("Code_caracteristique")
            End If
        End Set
    End Property

    Private _Valeur As String

    ''' <summary>
    ''' Valeur and Statut are the only mapped columns outside the key, so they are the only values
    ''' an update of an existing row can change.
    ''' </summary>
    <Column(Storage:="_Valeur")>
    Public Property Valeur() As String
        Get
            Return _Valeur
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' CanBeNull lets the column hold NULL, which reads back as a Nullable with no value. Unlike
    ''' the other setters, this one stores the value without IsEquals or PropertyChanged, so
    ''' bindings are not told of a change.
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

    ''' <summary>
    ''' Storage points the association at this field, which keeps the related Caracteristique.
    ''' ThisKey says that the Caracteristique is matched through Code_caracteristique.
    ''' </summary>
    Private _CaracteristiqueX As EntityRef(Of Caracteristique)

    <Association(Storage:="_CaracteristiqueX", ThisKey:="Code_caracteristique")>
    Public Property CaracteristiqueX() As Caracteristique
        Get
            Return _CaracteristiqueX.Entity
        End Get
        Set(ByVal value As Caracteristique)
            ' Assigning a Caracteristique copies its code straight into the field, not through the
            ' property, so the key changes with no PropertyChanged. Assigning Nothing clears the
            ' reference but leaves the key as it was.
            _CaracteristiqueX.Entity = value
            If Not IsNothing(value) Then _Code_caracteristique = value.Code_caracteristique
        End Set
    End Property

End Class
