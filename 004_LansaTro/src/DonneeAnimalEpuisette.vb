''' <summary>
''' Maps the DONNEE_ANIMAL_EPUISETTE table.
''' </summary>
<Table(Name:="DONNEE_ANIMAL_EPUISETTE")>
Public Class DonneeAnimalEpuisette
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_animal As Integer

    <Column(Storage:="_Code_animal", IsPrimaryKey:=True)>
    Public Property Code_animal() As Integer
        Get
            Return _Code_animal
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_animal, value) Then
                _Code_animal = value
                OnPropertyChanged("Code_animal")
            End If
        End Set
    End Property

    Private _Code_epuisette As Integer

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

    Private _Duree_presence As Integer

    <Column(Storage:="_Duree_presence")>
    Public Property Duree_presence() As Integer
        Get
            Return _Duree_presence
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Duree_presence, value) Then
                _Duree_presence = value
                OnPropertyChanged("Duree_presence")
            End If
        End Set
    End Property

    Private _GMQ As String

    <Column(Storage:="_GMQ")>
    Public Property GMQ() As String
        Get
            Return _GMQ
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_GMQ, value) Then
                _GMQ = value
                OnPropertyChanged("GMQ")
            End If
        End Set
    End Property

    Private _Numero As Integer

    <Column(Storage:="_Numero")>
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

    Private _Poids_carcasse As String

    <Column(Storage:="_Poids_carcasse")>
    Public Property Poids_carcasse() As String
        Get
            Return _Poids_carcasse
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Poids_carcasse, value) Then
                _Poids_carcasse = value
                OnPropertyChanged("Poids_carcasse")
            End If
        End Set
    End Property

    Private _Poids_debut As String

    <Column(Storage:="_Poids_debut")>
    Public Property Poids_debut() As String
        Get
            Return _Poids_debut
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Poids_debut, value) Then
                _Poids_debut = value
                OnPropertyChanged("Poids_debut")
            End If
        End Set
    End Property

    Private _Poids_vente As String

    <Column(Storage:="_Poids_vente")>
    Public Property Poids_vente() As String
        Get
            Return _Poids_vente
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Poids_vente, value) Then
                _Poids_vente = value
                OnPropertyChanged("Poids_vente")
            End If
        End Set
    End Property

    Private _Rendement As String

    <Column(Storage:="_Rendement")>
    Public Property Rendement() As String
        Get
            Return _Rendement
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Rendement, value) Then
                _Rendement = value
                OnPropertyChanged("Rendement")
            End If
        End Set
    End Property

End Class
