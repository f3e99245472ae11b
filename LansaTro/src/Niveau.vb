''' <summary>
''' Maps the NIVEAU table.
''' </summary>
<Table(Name:="NIVEAU")>
Public Class Niveau
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The event is declared here rather than inherited from MyBaseViewModel, so setters pass their
    ''' property name as a literal string that must follow any renaming.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_niveau As Integer

    <Column(Storage:="_Code_niveau", IsPrimaryKey:=True)>
    Public Property Code_niveau() As Integer
        Get
            Return _Code_niveau
        End Get
        Set(ByVal value As Integer)
            ' The value is stored and announced only when IsEquals reports it as different, so
            ' assigning the same code twice raises no event.
            If Not IsEquals(_Code_niveau, value) Then
                _Code_niveau = value
                OnPropertyChanged("Code_niveau")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not a mapped column: EstEgal ignores it, while CopyFrom copies the list reference.
    ''' </summary>
    Public Property ListeProductions As List(Of Production)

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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other setters, Statut stores every value and raises no PropertyChanged.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every public writable property of origin, mapped or not, so lists end up shared
    ''' rather than duplicated. A property whose copy throws is skipped and the rest still copy. The
    ''' private translation cache is not touched and keeps this level's value.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Niveau)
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
    Public Function EstEgal(ByRef obj As Niveau) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Only properties marked with ColumnAttribute count, Statut and the key included.
            ' Equals on the boxed values treats two Nothing values as equal.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Public Sub SetCodeNiveau()
        ' The code is whatever NewCode returns for the NIVEAU table. It goes through the property,
        ' so the change is announced.
        Code_niveau = NewCode("NIVEAU")
    End Sub

    ''' <summary>
    ''' Trims Nom in place, then rejects an empty name or one that RenvoieCode finds under another
    ''' code. Example: editing level 7 whose name comes back as code "7" passes with modification
    ''' True, while a new level with that same name fails as a duplicate.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Dim codeExistant As String = RenvoieCode(Nom, "NIVEAU")
        If codeExistant <> "" And Not (modification And codeExistant = Code_niveau.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' Looked up once with the upper-cased class name, "NIVEAU", and then cached. An empty
            ' result is looked up again on the next read, and a later change of Code_niveau keeps
            ' the old name.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_niveau, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

    ''' <summary>
    ''' Codes of the levels the growth needs name, read from NIVEAU by their names (see EstMemeNom);
    ''' -1, which no level has, when the base holds no such level.
    ''' </summary>
    Public Shared ReadOnly Property VEAU_DE_LAIT_FINITION As Integer
        Get
            Return CodeParNom("VEAU_DE_LAIT_FINITION")
        End Get
    End Property

    Public Shared ReadOnly Property VEAU_DE_LAIT_ENGRAISSEMENT As Integer
        Get
            Return CodeParNom("VEAU_DE_LAIT_ENGRAISSEMENT")
        End Get
    End Property

    Public Shared ReadOnly Property VEAU_PREPA_BLANC As Integer
        Get
            Return CodeParNom("VEAU_PREPA_BLANC")
        End Get
    End Property

    Public Shared ReadOnly Property VEAU_SEVRE_ROUX As Integer
        Get
            Return CodeParNom("VEAU_SEVRE_ROUX")
        End Get
    End Property

    Public Shared ReadOnly Property TAURILLON_ENGRAISSEMENT As Integer
        Get
            Return CodeParNom("TAURILLON_ENGRAISSEMENT")
        End Get
    End Property

    Public Shared ReadOnly Property TAURILLON_FINITION As Integer
        Get
            Return CodeParNom("TAURILLON_FINITION")
        End Get
    End Property

    Public Shared ReadOnly Property TRONQUET_FINITION As Integer
        Get
            Return CodeParNom("TRONQUET_FINITION")
        End Get
    End Property

    Public Shared ReadOnly Property VEAUX_DES_PRAIRIES As Integer
        Get
            Return CodeParNom("VEAUX_DES_PRAIRIES")
        End Get
    End Property

    ''' <summary>
    ''' Reads every NIVEAU row and filters in memory, so EstMemeNom runs as ordinary code on each
    ''' row rather than inside the query; the first match wins. Nothing is cached, so each read of
    ''' the properties above queries the table again.
    ''' </summary>
    Private Shared Function CodeParNom(ByVal nom As String) As Integer
        Dim niveau = db.Niveau.AsEnumerable().FirstOrDefault(Function(n) EstMemeNom(n.Nom, nom))
        Return If(IsNothing(niveau), -1, niveau.Code_niveau)
    End Function

End Class
