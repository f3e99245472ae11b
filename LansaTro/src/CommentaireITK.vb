''' <summary>
''' Maps the COMMENTAIRE_ITK table.
''' </summary>
<Table(Name:="COMMENTAIRE_ITK")>
Public Class CommentaireITK
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised from OnPropertyChanged by each setter below except Statut's, so bindings on this row
    ''' refresh when a column value changes.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every notifying setter goes through here; the string passed must be the property's exact
    ''' name, otherwise a WPF binding on that property is not refreshed.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_ITK As Integer

    ''' <summary>
    ''' Code_ITK, Code_region_user, Code_user and No_bloc are all marked IsPrimaryKey, so a comment
    ''' row is identified only by the four together.
    ''' </summary>
    <Column(Storage:="_Code_ITK", IsPrimaryKey:=True)>
    Public Property Code_ITK() As Integer
        Get
            Return _Code_ITK
        End Get
        Set(ByVal value As Integer)
            ' The field is written and the change announced only when IsEquals reports a
            ' difference, so reassigning the current value raises no event.
            If Not IsEquals(_Code_ITK, value) Then
                _Code_ITK = value
                OnPropertyChanged("Code_ITK")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _No_bloc As Integer

    ''' <summary>
    ''' No_bloc completes the key: comments sharing ITK, user and region are told apart by their
    ''' block number.
    ''' </summary>
    <Column(Storage:="_No_bloc", IsPrimaryKey:=True)>
    Public Property No_bloc() As Integer
        Get
            Return _No_bloc
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_bloc, value) Then
                _No_bloc = value
                OnPropertyChanged("No_bloc")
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
            ' Statut is stored as given, with no comparison and no PropertyChanged, so a view
            ' bound to it keeps the old status until it reads the property again.
            _Statut = value
        End Set
    End Property

    Private _Texte_commentaire As String

    <Column(Storage:="_Texte_commentaire")>
    Public Property Texte_commentaire() As String
        Get
            Return _Texte_commentaire
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Texte_commentaire, value) Then
                _Texte_commentaire = value
                OnPropertyChanged("Texte_commentaire")
            End If
        End Set
    End Property

End Class
