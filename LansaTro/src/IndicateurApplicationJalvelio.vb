''' <summary>
''' Maps the INDICATEUR_APPLICATION_JALVELIO table.
''' </summary>
<Table(Name:="INDICATEUR_APPLICATION_JALVELIO")>
Public Class IndicateurApplicationJalvelio
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the two key setters, and only when the value changes. Statut raises none.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Column Storage names these fields, so LINQ to SQL loads values into them directly and no
    ''' PropertyChanged fires while a row is read.
    ''' </summary>
    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' Code_application_jalvelio and Code_indicateur together form the composite primary key, so
    ''' each row is identified by the pair.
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

    Private _Code_indicateur As Integer

    <Column(Storage:="_Code_indicateur", IsPrimaryKey:=True)>
    Public Property Code_indicateur() As Integer
        Get
            Return _Code_indicateur
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_indicateur, value) Then
                _Code_indicateur = value
                OnPropertyChanged("Code_indicateur")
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
            ' Assigned without an equality check or notification, unlike the key setters.
            _Statut = value
        End Set
    End Property

End Class
