''' <summary>
''' Maps the COMPOSITION_PRODUIT_REGIONAL table.
''' </summary>
<Table(Name:="COMPOSITION_PRODUIT_REGIONAL")>
Public Class CompositionProduitRegional
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Fires from the guarded setters only; Statut, and key fields filled through
    ''' ProduitComposantX, change silently.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_produit_regional_composant As Integer

    ''' <summary>
    ''' Key of three columns with no user columns: a row is one component in one composed regional
    ''' product for one Code_region.
    ''' </summary>
    <Column(Storage:="_Code_produit_regional_composant", IsPrimaryKey:=True)>
    Public Property Code_produit_regional_composant() As Integer
        Get
            Return _Code_produit_regional_composant
        End Get
        Set(ByVal value As Integer)
            ' Reassigning the current value does nothing: IsEquals must report a difference before
            ' the field changes and the event fires.
            If Not IsEquals(_Code_produit_regional_composant, value) Then
                _Code_produit_regional_composant = value
                OnPropertyChanged("Code_produit_regional_composant")
            End If
        End Set
    End Property

    Private _Code_produit_regional_compose As Integer

    <Column(Storage:="_Code_produit_regional_compose", IsPrimaryKey:=True)>
    Public Property Code_produit_regional_compose() As Integer
        Get
            Return _Code_produit_regional_compose
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_produit_regional_compose, value) Then
                _Code_produit_regional_compose = value
                OnPropertyChanged("Code_produit_regional_compose")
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' No comparison or event here, as with the other mapped tables' Statut.
            _Statut = value
        End Set
    End Property

    Private _Taux As Nullable(Of Single)

    <Column(Storage:="_Taux", CanBeNull:=True)>
    Public Property Taux() As Nullable(Of Single)
        Get
            Return _Taux
        End Get
        Set(ByVal value As Nullable(Of Single))
            ' A nullable Taux lets a regional composition line have no rate.
            If Not IsEquals(_Taux, value) Then
                _Taux = value
                OnPropertyChanged("Taux")
            End If
        End Set
    End Property

    Private _ProduitComposantX As EntityRef(Of ProduitRegional)

    ''' <summary>
    ''' Joins on two columns only, Code_produit_regional_composant to Code_produit_regional and
    ''' Code_region to Code_region.
    ''' </summary>
    <Association(Storage:="_ProduitComposantX", ThisKey:="Code_produit_regional_composant, Code_region", OtherKey:="Code_produit_regional, Code_region")>
    Public Property ProduitComposantX() As ProduitRegional
        Get
            Return _ProduitComposantX.Entity
        End Get
        Set(ByVal value As ProduitRegional)
            _ProduitComposantX.Entity = value
            ' A regional product sets both join keys, e.g. product 40 of region 2 gives 40 and 2;
            ' Nothing leaves them as they were. Writing the fields directly raises no
            ' PropertyChanged.
            If Not IsNothing(value) Then
                _Code_produit_regional_composant = value.Code_produit_regional
                _Code_region = value.Code_region
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property from origin; an origin of Nothing leaves this row as
    ''' it was.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As CompositionProduitRegional)
        If Not IsNothing(origin) Then
            ' The property list is read from origin's runtime type, so a member this class lacks
            ' fails in SetValue.
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Failures are swallowed one by one; the remaining properties are still
                    ' copied.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
