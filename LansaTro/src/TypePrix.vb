''' <summary>
''' Maps the TYPE_PRIX table.
''' </summary>
<Table(Name:="TYPE_PRIX")>
Public Class TypePrix
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_type_prix is the primary key. SetCodeTypePrix fills it from NewCode, and Valider
    ''' compares it with the code found for a name.
    ''' </summary>
    Private _Code_type_prix As Integer

    <Column(Storage:="_Code_type_prix", IsPrimaryKey:=True)>
    Public Property Code_type_prix() As Integer
        Get
            Return _Code_type_prix
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_prix, value) Then
                _Code_type_prix = value
                OnPropertyChanged("Code_type_prix")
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

    Private _Nom_court As String

    <Column(Storage:="_Nom_court")>
    Public Property Nom_court() As String
        Get
            Return _Nom_court
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_court, value) Then
                _Nom_court = value
                OnPropertyChanged("Nom_court")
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
            ' Statut is stored without comparison or PropertyChanged, so bindings are not notified
            ' of it.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property from origin by reflection. A Nothing origin is
    ''' ignored, and a property whose copy throws is skipped without stopping the loop.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As TypePrix)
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
    Public Function EstEgal(ByRef obj As TypePrix) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Only properties with ColumnAttribute, including Statut, are compared, each by Object
            ' Equals on the boxed values, and the first difference returns False.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Public Sub SetCodeTypePrix()
        ' The code is assigned through the property, so PropertyChanged fires when the new code
        ' differs from the current one.
        Code_type_prix = NewCode("TYPE_PRIX")
    End Sub

    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' Trimming writes back through Nom, so the stored name loses its outer spaces, and a
        ' Nothing or blank name fails the length check that follows.
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Dim codeExistant As String = RenvoieCode(Nom, "TYPE_PRIX")
        ' A name already present is rejected unless this is a modification and the code found is
        ' this row's own. For example, saving row 5 with its unchanged name gets "5" back and
        ' passes, while a new row using that name fails.
        If codeExistant <> "" And Not (modification And codeExistant = Code_type_prix.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

End Class
