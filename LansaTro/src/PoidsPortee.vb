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

    ''' <summary>
    ''' Held as Single and, together with Poids, forms the composite key.
    ''' </summary>
    Private _Nb_agneaux As Single

    ''' <summary>
    ''' Both key columns are Single, so a lookup matches a row only when both values compare exactly
    ''' equal, e.g. Nb_agneaux 1.5 together with Poids 3.2.
    ''' </summary>
    <Column(Storage:="_Nb_agneaux", IsPrimaryKey:=True)>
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

    <Column(Storage:="_Poids", IsPrimaryKey:=True)>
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

    ''' <summary>
    ''' Nullable because the column allows NULL; Nothing stands for no stored value.
    ''' </summary>
    Private _Poids_portee As Nullable(Of Single)

    <Column(Storage:="_Poids_portee", CanBeNull:=True)>
    Public Property Poids_portee() As Nullable(Of Single)
        Get
            Return _Poids_portee
        End Get
        Set(ByVal value As Nullable(Of Single))
            ' Nothing is a possible value on either side of this comparison, since both the field
            ' and the new value are Nullable(Of Single).
            If Not IsEquals(_Poids_portee, value) Then
                _Poids_portee = value
                OnPropertyChanged("Poids_portee")
            End If
        End Set
    End Property

End Class
