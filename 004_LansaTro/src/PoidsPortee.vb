''' <summary>
''' Maps the POIDS_PORTEE table.
''' </summary>
<Table(Name:="POIDS_PORTEE")>
Public Class PoidsPortee
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_poids_portee As Integer

    <Column(Storage:="_Code_poids_portee", IsPrimaryKey:=True)>
    Public Property Code_poids_portee() As Integer
        Get
            Return _Code_poids_portee
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_poids_portee, value) Then
                _Code_poids_portee = value
                OnPropertyChanged("Code_poids_portee")
            End If
        End Set
    End Property

    Private _Nb_agneaux As Single

    <Column(Storage:="_Nb_agneaux")>
    Public Property Nb_agneaux() As Single
        Get
            Return _Nb_agneaux
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Nb_agneaux, value) Then
                _Nb_agneaux = value
                OnPropertyChanged("Nb_agneaux")
            End If
        End Set
    End Property

    Private _Poids As Single

    <Column(Storage:="_Poids")>
    Public Property Poids() As Single
        Get
            Return _Poids
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Poids, value) Then
                _Poids = value
                OnPropertyChanged("Poids")
            End If
        End Set
    End Property

    Private _Poids_portee As String

    <Column(Storage:="_Poids_portee")>
    Public Property Poids_portee() As String
        Get
            Return _Poids_portee
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Poids_portee, value) Then
                _Poids_portee = value
                OnPropertyChanged("Poids_portee")
            End If
        End Set
    End Property

End Class
