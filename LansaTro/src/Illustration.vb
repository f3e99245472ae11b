''' <summary>
''' Maps the ILLUSTRATION table.
''' </summary>
<Table(Name:="ILLUSTRATION")>
Public Class Illustration
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every setter except Statut's raises this with its property name, so bound views see the new
    ''' value.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_illustration As Integer

    <Column(Storage:="_Code_illustration", IsPrimaryKey:=True)>
    Public Property Code_illustration() As Integer
        Get
            Return _Code_illustration
        End Get
        Set(ByVal value As Integer)
            ' IsEquals keeps the event from firing when the same value is assigned again, so a
            ' reload with unchanged data raises nothing.
            If Not IsEquals(_Code_illustration, value) Then
                _Code_illustration = value
                OnPropertyChanged("Code_illustration")
            End If
        End Set
    End Property

    Private _Fichier_illustration As String

    <Column(Storage:="_Fichier_illustration")>
    Public Property Fichier_illustration() As String
        Get
            Return _Fichier_illustration
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Fichier_illustration, value) Then
                _Fichier_illustration = value
                OnPropertyChanged("Fichier_illustration")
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
            _Statut = value
        End Set
    End Property

    Private _Code_presentation As Nullable(Of Integer)

    <Column(Storage:="_Code_presentation", CanBeNull:=True)>
    Public Property Code_presentation() As Nullable(Of Integer)
        Get
            Return _Code_presentation
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_presentation, value) Then
                _Code_presentation = value
                OnPropertyChanged("Code_presentation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property by reflection, including Code_illustration, so this
    ''' row takes the origin's key too. A property that throws is skipped and the loop goes on, and
    ''' a Nothing origin leaves this row as it was.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Illustration)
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
    Public Function EstEgal(ByRef obj As Illustration) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Only properties marked with ColumnAttribute are compared. Shared Equals counts two
            ' Nothing values as equal and compares boxed Nullable values by value.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Public Sub SetCodeIllustration()
        ' Overwrites any code already set with the one NewCode returns for ILLUSTRATION, so call
        ' it only for a row that is not yet saved.
        Code_illustration = NewCode("ILLUSTRATION")
    End Sub

    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' The name is trimmed in place, so the trimmed text is both checked and kept. Len gives 0
        ' for Nothing, so a missing name fails as empty.
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Dim codeExistant As String = RenvoieCode(Nom, "ILLUSTRATION")
        ' A name found in the table is a duplicate unless this is a modification and the match is
        ' this row's own code. For example, editing row 5 named "Foin" finds "5" and passes, but
        ' creating a new "Foin" fails.
        If codeExistant <> "" And Not (modification And codeExistant = Code_illustration.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

End Class
