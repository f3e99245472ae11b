''' <summary>
''' Maps the ATELIER_APPLICATION_JALVELIO table.
''' </summary>
<Table(Name:="ATELIER_APPLICATION_JALVELIO")>
Public Class AtelierApplicationJALVELIO
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' Together with Code_atelier, this forms a composite primary key, so one object stands for one
    ''' pairing of the two codes. Neither code alone identifies the row.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    Private _Code_atelier As Integer

    <Column(Storage:="_Code_atelier", IsPrimaryKey:=True)>
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            ' OnPropertyChanged runs only when IsEquals reports a different value, so reassigning
            ' the same code is silent. LINQ to SQL fills the backing field directly through
            ' Storage when loading, which also raises nothing.
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

End Class
