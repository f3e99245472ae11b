''' <summary>
''' Maps the ETAPE_ITK table.
''' </summary>
<Table(Name:="ETAPE_ITK")>
Public Class EtapeITK
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the three column setters, and only when IsEquals finds a difference.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_etape_ITK is the sole key column of ETAPE_ITK.
    ''' </summary>
    Private _Code_etape_ITK As Integer

    <Column(Storage:="_Code_etape_ITK", IsPrimaryKey:=True)>
    Public Property Code_etape_ITK() As Integer
        Get
            Return _Code_etape_ITK
        End Get
        Set(ByVal value As Integer)
            ' Re-assigning the current key notifies nothing.
            If Not IsEquals(_Code_etape_ITK, value) Then
                _Code_etape_ITK = value
                OnPropertyChanged("Code_etape_ITK")
            End If
        End Set
    End Property

    Private _Code_type_ITK As Integer

    <Column(Storage:="_Code_type_ITK")>
    Public Property Code_type_ITK() As Integer
        Get
            Return _Code_type_ITK
        End Get
        Set(ByVal value As Integer)
            ' Only a real change of the ITK type notifies.
            If Not IsEquals(_Code_type_ITK, value) Then
                _Code_type_ITK = value
                OnPropertyChanged("Code_type_ITK")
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
            ' For Nom, IsEquals decides whether two strings count as the same.
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

End Class
