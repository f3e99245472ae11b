''' <summary>
''' Maps the MODELE_REGIONAL table.
''' </summary>
<Table(Name:="MODELE_REGIONAL")>
Public Class ModeleRegional
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_modele_regional As Integer

    <Column(Storage:="_Code_modele_regional", IsPrimaryKey:=True)>
    Public Property Code_modele_regional() As Integer
        Get
            Return _Code_modele_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_modele_regional, value) Then
                _Code_modele_regional = value
                OnPropertyChanged("Code_modele_regional")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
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
