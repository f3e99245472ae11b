''' <summary>
''' Maps the FAMILLE table.
''' </summary>
<Table(Name:="FAMILLE")>
Public Class Famille
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_famille As Integer

    <Column(Storage:="_Code_famille", IsPrimaryKey:=True)>
    Public Property Code_famille() As Integer
        Get
            Return _Code_famille
        End Get
        Set(ByVal value As Integer)
            ' The event fires only when the value really changes, so assigning the same code again
            ' raises nothing.
            If Not IsEquals(_Code_famille, value) Then
                _Code_famille = value
                OnPropertyChanged("Code_famille")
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other setters, Statut neither compares nor raises PropertyChanged, so
            ' bound views do not see its changes.
            _Statut = value
        End Set
    End Property

    Public Sub CopyFrom(ByRef origin As Famille)
        If Not IsNothing(origin) Then
            ' Every writable public property is copied through its setter, so changed ones raise
            ' PropertyChanged; a property that fails is skipped and the rest still copy.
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
    Public Function EstEgal(ByRef obj As Famille) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Only properties carrying ColumnAttribute are compared, so NomTraduction and other
            ' unmapped members never affect the result.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Public Sub SetCodeFamille()
        Code_famille = NewCode("FAMILLE")
    End Sub

    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' Trim turns Nothing into an empty string, so a missing name fails the length check below.
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Dim codeExistant As String = RenvoieCode(Nom, "FAMILLE")
        ' On creation any existing match is a duplicate; when modifying, a match on this row's own
        ' code passes. Example: renaming family 5 to a name held by code 5 gives "5" = "5", so no
        ' error.
        If codeExistant <> "" And Not (modification And codeExistant = Code_famille.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' The translated name is cached after the first read and not refreshed when
            ' Code_famille changes; an empty result is looked up again on each read.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_famille, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
