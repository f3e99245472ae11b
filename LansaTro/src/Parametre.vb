''' <summary>
''' Maps the PARAMETRE table.
''' </summary>
<Table(Name:="PARAMETRE")>
Public Class Parametre
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised by the setters of Code_parametre, Nom, Ordre_extraction and Type_parametre only when
    ''' IsEquals finds that the new value differs; the Statut setter never raises it.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_parametre As Integer

    <Column(Storage:="_Code_parametre", IsPrimaryKey:=True)>
    Public Property Code_parametre() As Integer
        Get
            Return _Code_parametre
        End Get
        Set(ByVal value As Integer)
            ' Storing and notifying only on a real change keeps bound controls from refreshing
            ' when the same value is written again, as when CopyFrom rewrites an unchanged field.
            If Not IsEquals(_Code_parametre, value) Then
                _Code_parametre = value
                OnPropertyChanged("Code_parametre")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three lists carry no Column attribute, so EstEgal ignores them, while CopyFrom assigns
    ''' them as the same list instances.
    ''' </summary>
    Public Property ListeAteliers As List(Of Atelier)

    Public Property ListeTypeEpuisettes As List(Of TypeEpuisette)

    Public Property ListeValeurs As List(Of ParametreListe)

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

    Private _Ordre_extraction As Nullable(Of Integer)

    <Column(Storage:="_Ordre_extraction", CanBeNull:=True)>
    Public Property Ordre_extraction() As Nullable(Of Integer)
        Get
            Return _Ordre_extraction
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Ordre_extraction, value) Then
                _Ordre_extraction = value
                OnPropertyChanged("Ordre_extraction")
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
            ' Unlike the other mapped setters, this one stores without comparing and without
            ' raising PropertyChanged.
            _Statut = value
        End Set
    End Property

    Private _Type_parametre As String

    <Column(Storage:="_Type_parametre")>
    Public Property Type_parametre() As String
        Get
            Return _Type_parametre
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Type_parametre, value) Then
                _Type_parametre = value
                OnPropertyChanged("Type_parametre")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property of origin, the lists included. The read-only
    ''' NomTraduction is skipped, so this instance keeps its own cached name. A property whose copy
    ''' throws is left as it was while the loop goes on, and a null origin changes nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Parametre)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As Parametre) As Boolean
        If IsNothing(obj) Then Return False
        ' Only the five Column properties take part. The shared Equals treats two Nothing values
        ' as equal, so two rows whose Ordre_extraction is Nothing do not differ on that column.
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' Filled on first read from RenvoieNom with Code_parametre and the upper-cased type
            ' name. An empty result is looked up again on the next read, and a later change of
            ' Code_parametre does not refresh a filled cache.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_parametre, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

    Public Sub SetCodeParametre()
        ' Goes through the setter, so a new code that differs from the current one raises
        ' PropertyChanged.
        Code_parametre = NewCode("PARAMETRE")
    End Sub

    ''' <summary>
    ''' The name is required and may not be another parameter's; an extraction order may not be
    ''' taken by another parameter, the order held before editing being this parameter's own.
    ''' </summary>
    Public Function Valider(ByVal ordrePrecedent As Integer, ByVal modification As Boolean) As Boolean
        ' Trimming writes back through the setter, so a name made only of spaces becomes empty and
        ' is rejected as a missing field.
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Dim codeTrouve As String = RenvoieCode(Nom, "PARAMETRE")
        ' An empty result means no parameter has this name. A match is accepted only when editing
        ' and the match is this row: editing code 12 and finding "12" passes, while creating with
        ' any match fails.
        If codeTrouve <> "" And Not (modification And codeTrouve = Code_parametre.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Dim ordre As Integer? = Ordre_extraction
        ' The lookup runs only when the order is set and differs from ordrePrecedent. Editing with
        ' previous order 3 and keeping 3 passes without a query, while moving to 5 fails if any
        ' stored row already has 5.
        If ordre.HasValue AndAlso ordre.Value <> ordrePrecedent AndAlso db.Parametre.Any(Function(p) p.Ordre_extraction = ordre) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

End Class
