''' <summary>
''' Maps the QUANTITE_PRODUIT_ITK table.
''' </summary>
<Table(Name:="QUANTITE_PRODUIT_ITK")>
Public Class QuantiteProduitITK
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Implements INotifyPropertyChanged itself rather than inheriting SelectableItem, so this
    ''' class has no Code property. WPF bindings match the name passed to OnPropertyChanged by
    ''' string, so each setter must pass its exact property name.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_etape_itk As Integer

    ''' <summary>
    ''' Code_etape_itk, Code_itk, Code_produit, Code_region_user and Code_user each carry
    ''' IsPrimaryKey, forming a five-part composite key.
    ''' </summary>
    <Column(Storage:="_Code_etape_itk", IsPrimaryKey:=True)>
    Public Property Code_etape_itk() As Integer
        Get
            Return _Code_etape_itk
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_etape_itk, value) Then
                _Code_etape_itk = value
                OnPropertyChanged("Code_etape_itk")
            End If
        End Set
    End Property

    Private _Code_itk As Integer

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

    Private _Code_produit As Integer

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

    Private _ITKX As EntityRef(Of ITK)

    ''' <summary>
    ''' Joins Code_itk to ITK.Code_itk. Setting ITKX copies that code into _Code_itk without a
    ''' change notice. Nothing leaves the code as it was.
    ''' </summary>
    <Association(Storage:="_ITKX", ThisKey:="Code_itk", OtherKey:="Code_itk")>
    Public Property ITKX() As ITK
        Get
            Return _ITKX.Entity
        End Get
        Set(ByVal value As ITK)
            _ITKX.Entity = value
            If Not IsNothing(value) Then _Code_itk = value.Code_itk
        End Set
    End Property

    ''' <summary>
    ''' No_colonne, No_ordre and No_tableau are non-nullable Integer columns, so a new row holds 0
    ''' in each until it is set.
    ''' </summary>
    Private _No_colonne As Integer

    <Column(Storage:="_No_colonne")>
    Public Property No_colonne() As Integer
        Get
            Return _No_colonne
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_colonne, value) Then
                _No_colonne = value
                OnPropertyChanged("No_colonne")
            End If
        End Set
    End Property

    Private _No_ordre As Integer

    <Column(Storage:="_No_ordre")>
    Public Property No_ordre() As Integer
        Get
            Return _No_ordre
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_ordre, value) Then
                _No_ordre = value
                OnPropertyChanged("No_ordre")
            End If
        End Set
    End Property

    Private _No_tableau As Integer

    <Column(Storage:="_No_tableau")>
    Public Property No_tableau() As Integer
        Get
            Return _No_tableau
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_tableau, value) Then
                _No_tableau = value
                OnPropertyChanged("No_tableau")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter raises no PropertyChanged and skips the equality check the other columns use.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Valeur is a plain Single with no CanBeNull, so unlike the Nullable columns it cannot hold
    ''' Nothing and starts at 0.
    ''' </summary>
    Private _Valeur As Single

    <Column(Storage:="_Valeur")>
    Public Property Valeur() As Single
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

End Class
