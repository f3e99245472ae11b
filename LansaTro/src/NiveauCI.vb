''' <summary>
''' Maps the NIVEAU_CI table.
''' </summary>
<Table(Name:="NIVEAU_CI")>
Public Class NiveauCI
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Setters announce changes through this event by literal property name, so a renamed property
    ''' needs its string changed too.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' A text column, while Noniveau further down is an Integer column. They are stored separately,
    ''' and nothing here keeps them in step.
    ''' </summary>
    Private _Code_de_Niveau As String

    <Column(Storage:="_Code_de_Niveau")>
    Public Property Code_de_Niveau() As String
        Get
            Return _Code_de_Niveau
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Code_de_Niveau, value) Then
                _Code_de_Niveau = value
                OnPropertyChanged("Code_de_Niveau")
            End If
        End Set
    End Property

    Private _Code_etape_calcul As Integer

    <Column(Storage:="_Code_etape_calcul")>
    Public Property Code_etape_calcul() As Integer
        Get
            Return _Code_etape_calcul
        End Get
        Set(ByVal value As Integer)
            ' As in every setter of this class except none, a value equal under IsEquals leaves
            ' the field untouched and raises no event.
            If Not IsEquals(_Code_etape_calcul, value) Then
                _Code_etape_calcul = value
                OnPropertyChanged("Code_etape_calcul")
            End If
        End Set
    End Property

    Private _Code_niveau_CI As Integer

    ''' <summary>
    ''' Code_niveau_CI alone is the primary key, so several rows may share the same Code_production,
    ''' Code_etape_calcul or Noniveau.
    ''' </summary>
    <Column(Storage:="_Code_niveau_CI", IsPrimaryKey:=True)>
    Public Property Code_niveau_CI() As Integer
        Get
            Return _Code_niveau_CI
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_niveau_CI, value) Then
                _Code_niveau_CI = value
                OnPropertyChanged("Code_niveau_CI")
            End If
        End Set
    End Property

    Private _Code_production As Integer

    <Column(Storage:="_Code_production")>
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

    Private _Noniveau As Integer

    <Column(Storage:="_Noniveau")>
    Public Property Noniveau() As Integer
        Get
            Return _Noniveau
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Noniveau, value) Then
                _Noniveau = value
                OnPropertyChanged("Noniveau")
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

    Private _Robot As Boolean

    <Column(Storage:="_Robot")>
    Public Property Robot() As Boolean
        Get
            Return _Robot
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean column has no empty state here: a row read or created without a value
            ' holds False.
            If Not IsEquals(_Robot, value) Then
                _Robot = value
                OnPropertyChanged("Robot")
            End If
        End Set
    End Property

    Private _Valeur As Single

    <Column(Storage:="_Valeur")>
    Public Property Valeur() As Single
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not a mapped column, so it is neither loaded nor saved with the row and lives only as long
    ''' as this object.
    ''' </summary>
    Public Property Donnees As DonneesCalcul

    Private _PlageHorDe As Nullable(Of Single)

    ''' <summary>
    ''' CanBeNull lets the column stay empty; the property then holds Nothing rather than zero, so
    ''' readers must check HasValue before using it.
    ''' </summary>
    <Column(Storage:="_PlageHorDe", CanBeNull:=True)>
    Public Property PlageHorDe() As Nullable(Of Single)
        Get
            Return _PlageHorDe
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_PlageHorDe, value) Then
                _PlageHorDe = value
                OnPropertyChanged("PlageHorDe")
            End If
        End Set
    End Property

End Class
