''' <summary>
''' Maps the ITK table.
''' </summary>
<Table(Name:="ITK")>
Public Class ITK
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter below except Statut's calls this only after IsEquals reports that the new value
    ''' differs, so assigning the current value again sends no notification.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_itk As Integer

    ''' <summary>
    ''' Code_itk, Code_user and Code_region_user together form the primary key. Storage lets LINQ to
    ''' SQL fill the field directly when it loads a row, so a fetched row raises no PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Code_itk", IsPrimaryKey:=True)>
    Public Property Code_itk() As Integer
        Get
            Return _Code_itk
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_itk, value) Then
                _Code_itk = value
                OnPropertyChanged("Code_itk")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The EleveurX setter also writes this field directly, without passing through this property.
    ''' </summary>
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

    Private _Code_eleveur As Integer

    <Column(Storage:="_Code_eleveur")>
    Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
            End If
        End Set
    End Property

    Private _Code_type_itk As Integer

    <Column(Storage:="_Code_type_itk")>
    Public Property Code_type_itk() As Integer
        Get
            Return _Code_type_itk
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_itk, value) Then
                _Code_type_itk = value
                OnPropertyChanged("Code_type_itk")
            End If
        End Set
    End Property

    Private _Code_race As Nullable(Of Integer)

    ''' <summary>
    ''' CanBeNull marks the column as nullable, so a null in the row becomes Nothing here rather
    ''' than 0.
    ''' </summary>
    <Column(Storage:="_Code_race", CanBeNull:=True)>
    Public Property Code_race() As Nullable(Of Integer)
        Get
            Return _Code_race
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_race, value) Then
                _Code_race = value
                OnPropertyChanged("Code_race")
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

    Private _Age_reference_1 As Nullable(Of Integer)

    <Column(Storage:="_Age_reference_1", CanBeNull:=True)>
    Public Property Age_reference_1() As Nullable(Of Integer)
        Get
            Return _Age_reference_1
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Age_reference_1, value) Then
                _Age_reference_1 = value
                OnPropertyChanged("Age_reference_1")
            End If
        End Set
    End Property

    Private _Age_reference_2 As Nullable(Of Integer)

    <Column(Storage:="_Age_reference_2", CanBeNull:=True)>
    Public Property Age_reference_2() As Nullable(Of Integer)
        Get
            Return _Age_reference_2
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Age_reference_2, value) Then
                _Age_reference_2 = value
                OnPropertyChanged("Age_reference_2")
            End If
        End Set
    End Property

    Private _Pas_progression_1 As Nullable(Of Integer)

    <Column(Storage:="_Pas_progression_1", CanBeNull:=True)>
    Public Property Pas_progression_1() As Nullable(Of Integer)
        Get
            Return _Pas_progression_1
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Pas_progression_1, value) Then
                _Pas_progression_1 = value
                OnPropertyChanged("Pas_progression_1")
            End If
        End Set
    End Property

    Private _Pas_progression_2 As Nullable(Of Integer)

    <Column(Storage:="_Pas_progression_2", CanBeNull:=True)>
    Public Property Pas_progression_2() As Nullable(Of Integer)
        Get
            Return _Pas_progression_2
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Pas_progression_2, value) Then
                _Pas_progression_2 = value
                OnPropertyChanged("Pas_progression_2")
            End If
        End Set
    End Property

    Private _Date_creation As Nullable(Of Date)

    <Column(Storage:="_Date_creation", CanBeNull:=True)>
    Public Property Date_creation() As Nullable(Of Date)
        Get
            Return _Date_creation
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_creation, value) Then
                _Date_creation = value
                OnPropertyChanged("Date_creation")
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
            ' This setter always assigns and raises no PropertyChanged, so a status change is not
            ' reported to listeners.
            _Statut = value
        End Set
    End Property

    Private _EleveurX As EntityRef(Of Eleveur)

    ''' <summary>
    ''' ThisKey names the three local columns that link this row to its breeder.
    ''' </summary>
    <Association(Storage:="_EleveurX", ThisKey:="Code_eleveur, Code_user, Code_region_user")>
    Public Property EleveurX() As Eleveur
        Get
            Return _EleveurX.Entity
        End Get
        Set(ByVal value As Eleveur)
            ' Setting a breeder copies its three codes into the backing fields without calling the
            ' setters, so no PropertyChanged fires for them. A breeder with Code_eleveur 12,
            ' Code_user 4 and Code_region_user 7 leaves this itinerary with those three values.
            ' Setting Nothing clears the link but keeps the old codes.
            _EleveurX.Entity = value
            If Not IsNothing(value) Then
                _Code_eleveur = value.Code_eleveur
                _Code_user = value.Code_user
                _Code_region_user = value.Code_region_user
            End If
        End Set
    End Property

    Private _Type_itkX As EntityRef(Of TypeITK)

    <Association(Storage:="_Type_itkX", ThisKey:="Code_type_itk")>
    Public Property Type_itkX() As TypeITK
        Get
            Return _Type_itkX.Entity
        End Get
        Set(ByVal value As TypeITK)
            _Type_itkX.Entity = value
            ' The same rule applies with one key. A type sets Code_type_itk, and Nothing leaves it
            ' as it was.
            If Not IsNothing(value) Then _Code_type_itk = value.Code_type_itk
        End Set
    End Property

    ''' <summary>
    ''' These four properties carry no Column attribute, so LINQ to SQL neither reads nor writes
    ''' them. They hold working data only while the object lives.
    ''' </summary>
    Public Property CalculX As Calcul

    Public Property ListeCommentaires As List(Of String)

    Public Property ListeProduitsEolia As List(Of List(Of ProduitEoliaITK))

    Public Property ListeTableaux As List(Of System.Windows.Controls.DataGrid)

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares the same lists, calculation and
    ''' grids with the original.
    ''' </summary>
    Public Function Clone() As Object
        Return Me.MemberwiseClone()
    End Function

    Public Sub CopyFrom(ByRef origin As ITK)
        ' A Nothing origin leaves this object unchanged.
        If Not IsNothing(origin) Then
            ' Each writable public property of origin's type is copied through its setter, so the
            ' setter rules apply. When origin's EleveurX is set, copying it rewrites the three key
            ' codes from that breeder, and Statut is copied without notification. The non-column
            ' properties are copied too, as shared references.
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' An exception on one property is swallowed and the loop moves on, so a
                    ' partial copy reports no error to the caller.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
