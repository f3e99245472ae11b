''' <summary>
''' Maps the LETTRE_CARTE table.
''' </summary>
<Table(Name:="LETTRE_CARTE")>
Public Class LettreCarte
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Only the setters with a change check call this; Statut does not.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_categorie As Integer

    <Column(Storage:="_Code_categorie")>
    Public Property Code_categorie() As Integer
        Get
            Return _Code_categorie
        End Get
        Set(ByVal value As Integer)
            ' An unchanged value is ignored, so bound controls are told only of real edits.
            If Not IsEquals(_Code_categorie, value) Then
                _Code_categorie = value
                OnPropertyChanged("Code_categorie")
            End If
        End Set
    End Property

    Private _Code_lettre_carte As Integer

    <Column(Storage:="_Code_lettre_carte", IsPrimaryKey:=True)>
    Public Property Code_lettre_carte() As Integer
        Get
            Return _Code_lettre_carte
        End Get
        Set(ByVal value As Integer)
            ' This is the primary key, so changing it on a row the data context already tracks
            ' alters its identity.
            If Not IsEquals(_Code_lettre_carte, value) Then
                _Code_lettre_carte = value
                OnPropertyChanged("Code_lettre_carte")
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
            ' Assigned directly, with no comparison and no PropertyChanged event.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Every writable public property is copied by reflection, and a property that throws on get or
    ''' set is skipped without a message; a Nothing origin copies nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As LettreCarte)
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
    Public Function EstEgal(ByRef obj As LettreCarte) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Properties without ColumnAttribute take no part in the comparison. Boxed values go
            ' through Object.Equals, so Nothing matches only Nothing.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

End Class
