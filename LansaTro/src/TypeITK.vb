''' <summary>
''' Maps the TYPE_ITK table.
''' </summary>
<Table(Name:="TYPE_ITK")>
Public Class TypeITK
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged from the four column setters whenever IsEquals reports a new
    ''' value.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_atelier is a plain mapped column, because this class declares no association to
    ''' Atelier.
    ''' </summary>
    Private _Code_atelier As Integer

    <Column(Storage:="_Code_atelier")>
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

    Private _Code_type_itk As Integer

    ''' <summary>
    ''' Code_type_itk alone is the primary key of TYPE_ITK.
    ''' </summary>
    <Column(Storage:="_Code_type_itk", IsPrimaryKey:=True)>
    Public Property Code_type_itk() As Integer
        Get
            Return _Code_type_itk
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_itk, value) Then
                _Code_type_itk = value
                OnPropertyChanged("Code_type_itk")
            End If
        End Set
    End Property

    Private _Archive As Boolean

    ''' <summary>
    ''' Archive is stored as a Boolean column and, like the other columns, announces only real
    ''' changes.
    ''' </summary>
    <Column(Storage:="_Archive")>
    Public Property Archive() As Boolean
        Get
            Return _Archive
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Archive, value) Then
                _Archive = value
                OnPropertyChanged("Archive")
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
            ' Nom is kept exactly as assigned, with no trimming here.
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EtapesITK carries no Column or Association attribute, so the table mapping neither loads nor
    ''' saves it. It stays Nothing until code assigns a list.
    ''' </summary>
    Public Property EtapesITK As List(Of EtapeITK)

End Class
