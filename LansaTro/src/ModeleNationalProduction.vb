''' <summary>
''' Maps the MODELE_NATIONAL_PRODUCTION table.
''' </summary>
<Table(Name:="MODELE_NATIONAL_PRODUCTION")>
Public Class ModeleNationalProduction
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' First of three key columns: one row per combination of template code, country and production
    ''' code, so a production can be paired with many templates and a template with many
    ''' productions.
    ''' </summary>
    Private _Code_modele_national As Integer

    <Column(Storage:="_Code_modele_national", IsPrimaryKey:=True)>
    Public Property Code_modele_national() As Integer
        Get
            Return _Code_modele_national
        End Get
        Set(ByVal value As Integer)
            ' Equal values are not written and raise no PropertyChanged.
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

    Private _Code_production As Integer

    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_production, value) Then
                _Code_production = value
                OnPropertyChanged("Code_production")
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
            ' The status setter assigns directly, with no comparison and no event, unlike the key
            ' properties.
            _Statut = value
        End Set
    End Property

End Class
