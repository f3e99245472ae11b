''' <summary>
''' Maps the CARACTERISTIQUE_MODELE_REGIONAL_BOUTON table.
''' </summary>
<Table(Name:="CARACTERISTIQUE_MODELE_REGIONAL_BOUTON")>
Public Class CaracteristiqueModeleRegionalBouton
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_bouton As Integer

    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return _Code_bouton
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_bouton, value) Then
                _Code_bouton = value
                OnPropertyChanged("Code_bouton")
            End If
        End Set
    End Property

    Private _Code_illustration As Nullable(Of Integer)

    <Column(Storage:="_Code_illustration", CanBeNull:=True)>
    Public Property Code_illustration() As Nullable(Of Integer)
        Get
            Return _Code_illustration
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_illustration, value) Then
                _Code_illustration = value
                OnPropertyChanged("Code_illustration")
            End If
        End Set
    End Property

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

    Private _No_page As Integer

    <Column(Storage:="_No_page")>
    Public Property No_page() As Integer
        Get
            Return _No_page
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_page, value) Then
                _No_page = value
                OnPropertyChanged("No_page")
            End If
        End Set
    End Property

End Class
