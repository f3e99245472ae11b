''' <summary>
''' Maps the OBJECTIF_MINERAL table.
''' </summary>
<Table(Name:="OBJECTIF_MINERAL")>
Public Class ObjectifMineral
    Inherits SelectableItem

    ''' <summary>
    ''' Storage lets LINQ to SQL fill _Code_objectif_mineral directly, so rows loaded from the table
    ''' raise no change notification; only the setter notifies.
    ''' </summary>
    Private _Code_objectif_mineral As Integer

    <Column(Storage:="_Code_objectif_mineral", IsPrimaryKey:=True)>
    Public Property Code_objectif_mineral() As Integer
        Get
            Return _Code_objectif_mineral
        End Get
        Set(ByVal value As Integer)
            ' Assigns and notifies only when IsEquals reports a different value.
            If Not IsEquals(_Code_objectif_mineral, value) Then
                _Code_objectif_mineral = value
                OnPropertyChanged("Code_objectif_mineral")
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

    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_objectif_mineral
        End Get
    End Property

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' The translated name is read once and cached. A blank result is looked up again on
            ' the next read. A later change of Code_objectif_mineral keeps the cached name.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_objectif_mineral, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
