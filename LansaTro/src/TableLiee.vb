''' <summary>
''' Maps the TABLE_LIEE table.
''' </summary>
<Table(Name:="TABLE_LIEE")>
Public Class TableLiee
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Nom_table_liee As String

    ''' <summary>
    ''' Both names are key columns, so each pair of linked table and master table appears once.
    ''' </summary>
    <Column(Storage:="_Nom_table_liee", IsPrimaryKey:=True)>
    Public Property Nom_table_liee() As String
        Get
            Return _Nom_table_liee
        End Get
        Set(ByVal value As String)
            ' Writes and notifies only when the name differs from the current one.
            If Not IsEquals(_Nom_table_liee, value) Then
                _Nom_table_liee = value
                OnPropertyChanged("Nom_table_liee")
            End If
        End Set
    End Property

    Private _Nom_table_maitre As String

    ''' <summary>
    ''' Second half of the key. Changing either name gives a different row identity.
    ''' </summary>
    <Column(Storage:="_Nom_table_maitre", IsPrimaryKey:=True)>
    Public Property Nom_table_maitre() As String
        Get
            Return _Nom_table_maitre
        End Get
        Set(ByVal value As String)
            ' Same pattern as Nom_table_liee: write and PropertyChanged only on a real change.
            If Not IsEquals(_Nom_table_maitre, value) Then
                _Nom_table_maitre = value
                OnPropertyChanged("Nom_table_maitre")
            End If
        End Set
    End Property

End Class
