''' <summary>
''' Maps the BOUTON_PRODUCTION table.
''' </summary>
<Table(Name:="BOUTON_PRODUCTION")>
Public Class BoutonProduction
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only from the setters of the three key properties.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' Code_application_jalvelio, Code_bouton and Code_production together make the primary key, so
    ''' a row exists per combination of the three codes.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            ' Only a value that IsEquals finds different is stored and announced.
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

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

    ''' <summary>
    ''' CanBeNull maps a NULL Statut to a Nullable(Of Byte) without a value.
    ''' </summary>
    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Stored without the IsEquals check or PropertyChanged, unlike the key properties, so
            ' bindings on Statut are not refreshed.
            _Statut = value
        End Set
    End Property

End Class
