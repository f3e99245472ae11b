''' <summary>
''' Maps the GAMME_MINERAL table.
''' </summary>
<Table(Name:="GAMME_MINERAL")>
Public Class GammeMineral
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_gamme_mineral As Integer

    <Column(Storage:="_Code_gamme_mineral", IsPrimaryKey:=True)>
    Public Property Code_gamme_mineral() As Integer
        Get
            Return _Code_gamme_mineral
        End Get
        Set(ByVal value As Integer)
            ' Assigning the current code again raises no notification, since the field and event
            ' are skipped when IsEquals reports equality.
            If Not IsEquals(_Code_gamme_mineral, value) Then
                _Code_gamme_mineral = value
                OnPropertyChanged("Code_gamme_mineral")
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

    ''' <summary>
    ''' An empty string marks the name as not yet looked up.
    ''' </summary>
    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' The translated name is fetched on the first read, using the code and the upper-cased
            ' class name "GAMMEMINERAL", then cached. A lookup that returns an empty string is
            ' repeated on the next read. The cache is not cleared when Code_gamme_mineral changes,
            ' so it keeps the name found for the earlier code.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_gamme_mineral, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
