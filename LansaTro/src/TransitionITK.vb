''' <summary>
''' Maps the TRANSITION_ITK table.
''' </summary>
<Table(Name:="TRANSITION_ITK")>
Public Class TransitionITK
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged from the setters below whenever a column value actually changes,
    ''' so bound views can refresh.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_ITK, Code_produit, Code_region_user and Code_user together form the composite primary
    ''' key, so a row is identified only by all four values.
    ''' </summary>
    Private _Code_ITK As Integer

    <Column(Storage:="_Code_ITK", IsPrimaryKey:=True)>
    Public Property Code_ITK() As Integer
        Get
            Return _Code_ITK
        End Get
        Set(ByVal value As Integer)
            ' The setter raises PropertyChanged only when IsEquals reports the new value as
            ' different. Assigning the current value again stays silent, and most of the other
            ' column setters follow the same pattern.
            If Not IsEquals(_Code_ITK, value) Then
                _Code_ITK = value
                OnPropertyChanged("Code_ITK")
            End If
        End Set
    End Property

    Private _Code_produit As Integer

    ''' <summary>
    ''' Code_produit, Code_user and Code_region_user are also the three columns that the ProduitX
    ''' association joins on.
    ''' </summary>
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)>
    Public Property Code_produit() As Integer
        Get
            Return _Code_produit
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_produit, value) Then
                _Code_produit = value
                OnPropertyChanged("Code_produit")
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

    Private _Demarrage_transition As Integer

    <Column(Storage:="_Demarrage_transition")>
    Public Property Demarrage_transition() As Integer
        Get
            Return _Demarrage_transition
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Demarrage_transition, value) Then
                _Demarrage_transition = value
                OnPropertyChanged("Demarrage_transition")
            End If
        End Set
    End Property

    Private _Fin_transition As Integer

    <Column(Storage:="_Fin_transition")>
    Public Property Fin_transition() As Integer
        Get
            Return _Fin_transition
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Fin_transition, value) Then
                _Fin_transition = value
                OnPropertyChanged("Fin_transition")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ms and Statut are the two nullable columns here, and CanBeNull lets a Nothing value be
    ''' stored and read as SQL NULL.
    ''' </summary>
    Private _Ms As Nullable(Of Single)

    <Column(Storage:="_Ms", CanBeNull:=True)>
    Public Property Ms() As Nullable(Of Single)
        Get
            Return _Ms
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Ms, value) Then
                _Ms = value
                OnPropertyChanged("Ms")
            End If
        End Set
    End Property

    Private _Pourcentage_debut As Single

    <Column(Storage:="_Pourcentage_debut")>
    Public Property Pourcentage_debut() As Single
        Get
            Return _Pourcentage_debut
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Pourcentage_debut, value) Then
                _Pourcentage_debut = value
                OnPropertyChanged("Pourcentage_debut")
            End If
        End Set
    End Property

    Private _Pourcentage_mb As Single

    <Column(Storage:="_Pourcentage_mb")>
    Public Property Pourcentage_mb() As Single
        Get
            Return _Pourcentage_mb
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Pourcentage_mb, value) Then
                _Pourcentage_mb = value
                OnPropertyChanged("Pourcentage_mb")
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
            ' Unlike the other column setters, Statut stores the value without comparing it and
            ' without raising PropertyChanged, so bindings are not told of a Statut change.
            _Statut = value
        End Set
    End Property

    Private _Type_transition As Integer

    <Column(Storage:="_Type_transition")>
    Public Property Type_transition() As Integer
        Get
            Return _Type_transition
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Type_transition, value) Then
                _Type_transition = value
                OnPropertyChanged("Type_transition")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EntityRef holding the related Produit, which LINQ to SQL fills through the association
    ''' declared on ProduitX.
    ''' </summary>
    Private _ProduitX As EntityRef(Of Produit)

    ''' <summary>
    ''' ThisKey lists the three local columns that match the Produit key, in that order.
    ''' </summary>
    <Association(Storage:="_ProduitX", ThisKey:="Code_produit, Code_user, Code_region_user")>
    Public Property ProduitX() As Produit
        Get
            Return _ProduitX.Entity
        End Get
        Set(ByVal value As Produit)
            ' Setting a Produit copies its three key values straight into the backing fields, so
            ' the key columns follow the new product without raising PropertyChanged. Assigning
            ' Nothing clears the reference but leaves the keys as they were.
            _ProduitX.Entity = value
            If Not IsNothing(value) Then
                _Code_produit = value.Code_produit
                _Code_user = value.Code_user
                _Code_region_user = value.Code_region_user
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property of origin onto this row through reflection, and a
    ''' Nothing origin leaves the row unchanged. ProduitX is writable, so it is copied too, and when
    ''' origin holds a Produit its keys are written again into the key fields. A property whose copy
    ''' throws is skipped silently and the loop goes on.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As TransitionITK)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Each value goes through the public setter, so changed columns raise
                    ' PropertyChanged one by one, while Statut is copied without notification.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
