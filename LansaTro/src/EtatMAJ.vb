''' <summary>
''' Maps the ETAT_MAJ table.
''' </summary>
<Table(Name:="ETAT_MAJ")>
Public Class EtatMAJ
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the four column setters, each when its value really changes.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The key combines Code_region_user, Code_user and Nom_table, so there is one row per region
    ''' user, user and table name.
    ''' </summary>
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

    ''' <summary>
    ''' Code_user is the second part of the composite key.
    ''' </summary>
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

    Private _Nom_table As String

    ''' <summary>
    ''' Nom_table is a key column held as a string, so it completes the key with the two codes.
    ''' </summary>
    <Column(Storage:="_Nom_table", IsPrimaryKey:=True)>
    Public Property Nom_table() As String
        Get
            Return _Nom_table
        End Get
        Set(ByVal value As String)
            ' Assigning the same table name raises nothing.
            If Not IsEquals(_Nom_table, value) Then
                _Nom_table = value
                OnPropertyChanged("Nom_table")
            End If
        End Set
    End Property

    Private _Synchronise As Boolean

    ''' <summary>
    ''' Synchronise is the only column that is not part of the key.
    ''' </summary>
    <Column(Storage:="_Synchronise")>
    Public Property Synchronise() As Boolean
        Get
            Return _Synchronise
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change of the flag notifies bindings.
            If Not IsEquals(_Synchronise, value) Then
                _Synchronise = value
                OnPropertyChanged("Synchronise")
            End If
        End Set
    End Property

End Class
