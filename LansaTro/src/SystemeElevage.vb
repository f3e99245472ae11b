''' <summary>
''' Maps the SYSTEME_ELEVAGE table.
''' </summary>
<Table(Name:="SYSTEME_ELEVAGE")>
Public Class SystemeElevage
    Inherits SelectableItem

    ''' <summary>
    ''' Backing field for the primary key. The setter writes it only when the value differs, and
    ''' CopyFrom reaches it through the property, never directly.
    ''' </summary>
    Private _Code_systeme_elevage As Integer

    ''' <summary>
    ''' The key column. Code (below) exposes the same value to SelectableItem callers, so changing
    ''' it here changes both.
    ''' </summary>
    <Column(Storage:="_Code_systeme_elevage", IsPrimaryKey:=True)>
    Public Property Code_systeme_elevage() As Integer
        Get
            Return _Code_systeme_elevage
        End Get
        Set(ByVal value As Integer)
            ' An assignment of the same value is skipped, so listeners get PropertyChanged only
            ' for a real change.
            If Not IsEquals(_Code_systeme_elevage, value) Then
                _Code_systeme_elevage = value
                OnPropertyChanged("Code_systeme_elevage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not a mapped column, so EstEgal ignores it. CopyFrom copies the list reference, so both rows
    ''' then share one list.
    ''' </summary>
    Public Property ListeAteliers As List(Of Atelier)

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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike Code_systeme_elevage and Nom, Statut is stored without a comparison and
            ' raises no PropertyChanged, so a bound view does not learn of the change.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the base class the row's key, so generic selection code can identify it without
    ''' knowing this table.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_systeme_elevage
        End Get
    End Property

    Public Sub CopyFrom(ByRef origin As SystemeElevage)
        If Not IsNothing(origin) Then
            ' Only public properties are visited. The private _NomTraduction cache is not copied,
            ' and the read-only Code and NomTraduction fail CanWrite and are skipped.
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Each property is set in its own Try, so one property that throws is skipped
                    ' silently and the rest are still copied.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As SystemeElevage) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Only properties marked Column are compared, here the key, Nom and Statut. Two empty
            ' Statut values compare equal through Object.Equals.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Cache for the translated name. It starts empty, so the first read looks the name up.
    ''' </summary>
    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' The lookup runs once and is not redone when Code_systeme_elevage changes later. If
            ' it returns "", every read repeats it.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_systeme_elevage, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

    Public Sub SetCodeSystemeElevage()
        ' Goes through the property setter, so the new key also raises
        ' PropertyChanged("Code_systeme_elevage").
        Code_systeme_elevage = NewCode("SYSTEME_ELEVAGE")
    End Sub

    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' Trims through the setter, so the caller's row itself is changed and listeners are
        ' notified when spaces are removed.
        Nom = Trim(Nom)
        ' A name made only of spaces is empty after trimming and is rejected.
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Dim codeExistant As String = RenvoieCode(Nom, "SYSTEME_ELEVAGE")
        ' An existing name is refused unless this is a modification and the match is this row.
        ' Example: editing row 7 named "Bio" gets "7" back and passes, but adding "Bio" fails.
        If codeExistant <> "" And Not (modification And codeExistant = Code_systeme_elevage.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

End Class
