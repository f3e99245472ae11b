''' <summary>
''' Maps the ATELIER_SYSTEME_ELEVAGE table.
''' </summary>
<Table(Name:="ATELIER_SYSTEME_ELEVAGE")>
Public Class AtelierSystemeElevage
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_atelier As Integer

    ''' <summary>
    ''' Code_atelier and Code_systeme_elevage together form the composite primary key, so one object
    ''' stands for one pairing of atelier and breeding-system codes.
    ''' </summary>
    <Column(Storage:="_Code_atelier", IsPrimaryKey:=True)>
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

    Private _Code_systeme_elevage As Integer

    <Column(Storage:="_Code_systeme_elevage", IsPrimaryKey:=True)>
    Public Property Code_systeme_elevage() As Integer
        Get
            Return _Code_systeme_elevage
        End Get
        Set(ByVal value As Integer)
            ' PropertyChanged is raised only when IsEquals reports a different value, so repeated
            ' assignments of the same code stay silent.
            If Not IsEquals(_Code_systeme_elevage, value) Then
                _Code_systeme_elevage = value
                OnPropertyChanged("Code_systeme_elevage")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' With CanBeNull, Nothing here is stored as a NULL column value.
    ''' </summary>
    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' This setter assigns directly, without the IsEquals check and without raising
            ' PropertyChanged.
            _Statut = value
        End Set
    End Property

End Class
