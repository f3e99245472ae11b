''' <summary>
''' Maps the INGESTIBILITE table.
''' </summary>
<Table(Name:="INGESTIBILITE")>
Public Class Ingestibilite
    Inherits SelectableItem

    Private _Code_ingestibilite As Integer

    <Column(Storage:="_Code_ingestibilite", IsPrimaryKey:=True)>
    Public Property Code_ingestibilite() As Integer
        Get
            Return _Code_ingestibilite
        End Get
        Set(ByVal value As Integer)
            ' The setter stores the value and raises OnPropertyChanged only when IsEquals reports
            ' a difference, so assigning the current value again sends no change notice; Nom and
            ' Valeur follow the same pattern.
            If Not IsEquals(_Code_ingestibilite, value) Then
                _Code_ingestibilite = value
                OnPropertyChanged("Code_ingestibilite")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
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
    ''' Code gives the SelectableItem base the primary key Code_ingestibilite.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_ingestibilite
        End Get
    End Property

    ''' <summary>
    ''' An empty string marks the translated name as not yet looked up.
    ''' </summary>
    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' RenvoieNom is called with the code and the upper-cased type name, here
            ' "INGESTIBILITE", and its result is cached; an empty result leaves the cache empty,
            ' so the lookup repeats on each read.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_ingestibilite, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
