''' <summary>
''' Maps the CALCUL_ITK table.
''' </summary>
<Table(Name:="CALCUL_ITK")>
Public Class CalculITK
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the key and Poids_reference setters only when the new value differs from the
    ''' stored one, so assigning the same value twice notifies once.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_ITK As Integer

    ''' <summary>
    ''' This column and the next four are all marked IsPrimaryKey, so a row is identified by the
    ''' combination of Code_ITK, Code_calcul, Code_region_user, Code_user and No_ration.
    ''' </summary>
    <Column(Storage:="_Code_ITK", IsPrimaryKey:=True)>
    Public Property Code_ITK() As Integer
        Get
            Return _Code_ITK
        End Get
        Set(ByVal value As Integer)
            ' The comparison goes through IsEquals before any write, so an unchanged value neither
            ' touches the field nor raises PropertyChanged.
            If Not IsEquals(_Code_ITK, value) Then
                _Code_ITK = value
                OnPropertyChanged("Code_ITK")
            End If
        End Set
    End Property

    Private _Code_calcul As Integer

    ''' <summary>
    ''' Code_calcul, Code_user and Code_region_user also form the ThisKey of the CalculX association
    ''' below, which writes them when a Calcul is attached.
    ''' </summary>
    <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)>
    Public Property Code_calcul() As Integer
        Get
            Return _Code_calcul
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_calcul, value) Then
                _Code_calcul = value
                OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _No_ration As Integer

    <Column(Storage:="_No_ration", IsPrimaryKey:=True)>
    Public Property No_ration() As Integer
        Get
            Return _No_ration
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_ration, value) Then
                _No_ration = value
                OnPropertyChanged("No_ration")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable because the column is declared CanBeNull, so Nothing means no reference weight is
    ''' stored.
    ''' </summary>
    Private _Poids_reference As Nullable(Of Single)

    <Column(Storage:="_Poids_reference", CanBeNull:=True)>
    Public Property Poids_reference() As Nullable(Of Single)
        Get
            Return _Poids_reference
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Poids_reference, value) Then
                _Poids_reference = value
                OnPropertyChanged("Poids_reference")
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
            ' Unlike the other setters, this one stores the value without comparing it and raises
            ' no PropertyChanged, so bound views are not told of a new Statut.
            _Statut = value
        End Set
    End Property

    Private _CalculX As EntityRef(Of Calcul)

    ''' <summary>
    ''' Links this row to its Calcul through three of its key columns; Code_ITK and No_ration play
    ''' no part in the link.
    ''' </summary>
    <Association(Storage:="_CalculX", ThisKey:="Code_calcul, Code_user, Code_region_user")>
    Public Property CalculX() As Calcul
        Get
            Return _CalculX.Entity
        End Get
        Set(ByVal value As Calcul)
            ' Assigning Nothing clears the linked entity but leaves the three key fields holding
            ' their previous values.
            _CalculX.Entity = value
            If Not IsNothing(value) Then
                ' The key fields are written directly, bypassing their setters, so no
                ' PropertyChanged is raised for them.
                _Code_calcul = value.Code_calcul
                _Code_user = value.Code_user
                _Code_region_user = value.Code_region_user
            End If
        End Set
    End Property

End Class
