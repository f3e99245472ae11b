''' <summary>
''' Maps the MODELE_NATIONAL table.
''' </summary>
<Table(Name:="MODELE_NATIONAL")>
Public Class ModeleNational
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_modele_national As Integer

    <Column(Storage:="_Code_modele_national", IsPrimaryKey:=True)>
    Public Property Code_modele_national() As Integer
        Get
            Return _Code_modele_national
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_modele_national, value) Then
                _Code_modele_national = value
                OnPropertyChanged("Code_modele_national")
            End If
        End Set
    End Property

    Private _Code_pays As Integer

    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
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

End Class
