''' <summary>
''' Maps the TABLE_DEFINITION table.
''' </summary>
<Table(Name:="TABLE_DEFINITION")>
Public Class TableDefinition
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every setter below calls this with its own property name, only after the value has really
    ''' changed.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Nom As String

    ''' <summary>
    ''' The table's name is the key, so two definitions cannot share a name.
    ''' </summary>
    <Column(Storage:="_Nom", IsPrimaryKey:=True)>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            ' Strings are compared before assignment, so re-setting the same name raises no
            ' PropertyChanged.
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _Ordre As Integer

    <Column(Storage:="_Ordre")>
    Public Property Ordre() As Integer
        Get
            Return _Ordre
        End Get
        Set(ByVal value As Integer)
            ' Only a changed Ordre is stored and notified.
            If Not IsEquals(_Ordre, value) Then
                _Ordre = value
                OnPropertyChanged("Ordre")
            End If
        End Set
    End Property

    Private _Type_table As Integer

    <Column(Storage:="_Type_table")>
    Public Property Type_table() As Integer
        Get
            Return _Type_table
        End Get
        Set(ByVal value As Integer)
            ' Same pattern: assignment and PropertyChanged("Type_table") only on a real change.
            If Not IsEquals(_Type_table, value) Then
                _Type_table = value
                OnPropertyChanged("Type_table")
            End If
        End Set
    End Property

End Class
