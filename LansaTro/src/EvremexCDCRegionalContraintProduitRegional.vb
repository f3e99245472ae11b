' Maps one row of a LINQ to SQL table whose primary key combines three integer codes: the CDC
' regional code, the region code and the regional product code. It also links the row to a
' ProduitRegional through the product and region codes and holds optional minimum and maximum
' values, a label and a status. Each setter except Statut first asks IsEquals whether the value
' has changed and, if so, stores it and calls OnPropertyChanged. Mini, Maxi and Libelle then also
' raise ElementChanged.
Imports System.ComponentModel

<System.Data.Linq.Mapping.Table(Name:="EVREMEX_CDC_REGIONAL_CONTRAINT_PRODUIT_REGIONAL")> _
Public Class EvremexCDCRegionalContraintProduitRegional
    Inherits SelectableItem

    
   ''' <summary>
   ''' Raised only by the Mini, Maxi and Libelle setters, after OnPropertyChanged. Changes to the
   ''' key columns or to Statut never raise it.
   ''' </summary>
   Public Event ElementChanged()

#Region "Propriétés"
   
 
    Private _Code_evremex_CDC_regional As Integer
    ''' <summary>
    ''' This is one of three columns marked IsPrimaryKey, so a row is identified only by all three
    ''' codes together.
    ''' </summary>
    <System.Data.Linq.Mapping.Column(Storage:="_Code_evremex_CDC_regional", IsPrimaryKey:=True)> _
    Public Property Code_evremex_CDC_regional As Integer
        Get
            Return Me._Code_evremex_CDC_regional
        End Get
        Set(ByVal value As Integer)
            ' When IsEquals reports the same value, the setter does nothing, so assigning the
            ' current value sends no notification.
            If Not IsEquals(Me._Code_evremex_CDC_regional, value) Then
                Me._Code_evremex_CDC_regional = value
                OnPropertyChanged("Code_evremex_CDC_regional")
            End If
        End Set
    End Property
    
 
    Private _Code_region As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region As Integer
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_region, value) Then
                Me._Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property
    
 
    Private _Code_produit_regional As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> _
    Public Property Code_produit_regional As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_produit_regional, value) Then
                Me._Code_produit_regional = value
                OnPropertyChanged("Code_produit_regional")
            End If
        End Set
    End Property
    
    
 
    Private _ProduitX As Data.Linq.EntityRef(Of ProduitRegional)
    ''' <summary>
    ''' The association matches on two columns, product code and region code.
    ''' </summary>
    <System.Data.Linq.Mapping.Association(Storage:="_ProduitX", ThisKey:="Code_produit_regional, Code_region", OtherKey:="Code_produit_regional,Code_region", IsForeignKey:=False)> _
    Public Property ProduitX() As ProduitRegional
        Get
            Return Me._ProduitX.Entity
        End Get
        Set(ByVal value As ProduitRegional)
            Me._ProduitX.Entity = value
            ' Only the product code is copied from the assigned entity. It is written to the
            ' backing field, so OnPropertyChanged is not called, and _Code_region is left as it
            ' was. Assigning Nothing changes the reference but keeps the code.
            If Not IsNothing(value) Then Me._Code_produit_regional = Me._ProduitX.Entity.Code_produit_regional
        End Set
    End Property
    
 
    ''' <summary>
    ''' Nullable, with CanBeNull, so a NULL column reads back as Nothing.
    ''' </summary>
    Private _mini As Nullable(Of Single)
    <System.Data.Linq.Mapping.Column(Storage:="_mini", CanBeNull:=True)> _
    Public Property Mini As Nullable(Of Single)
        Get
            Return Me._mini
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(Me._mini, value) Then
                Me._mini = value
                OnPropertyChanged("Mini")
                RaiseEvent ElementChanged()

            End If
        End Set
    End Property
    
     
 
    Private _maxi As Nullable(Of Single)
    <System.Data.Linq.Mapping.Column(Storage:="_maxi", CanBeNull:=True)> _
    Public Property Maxi As Nullable(Of Single)
        Get
            Return Me._maxi
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(Me._maxi, value) Then
                Me._maxi = value
                OnPropertyChanged("Maxi")
                RaiseEvent ElementChanged()

            End If
        End Set
    End Property
    
     
 
    Private _libelle As String
    <System.Data.Linq.Mapping.Column(Storage:="_libelle")> _
    Public Property Libelle As String
        Get
            Return Me._libelle
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._libelle, value) Then
                Me._libelle = value
                OnPropertyChanged("Libelle")
                RaiseEvent ElementChanged()
            End If
        End Set
    End Property
    
     
 
    Private _Statut As Nullable(Of Byte)
    <System.Data.Linq.Mapping.Column(Storage:="_Statut")> _
    Public Property Statut As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Stored without the IsEquals check and without any notification or event.
            Me._Statut = value
            
        End Set
    End Property
#End Region

#Region "Custom"

    ''' <summary>
    ''' Returns only the product code. For example, product 12 in region 3 and product 12 in region
    ''' 5 both give Code 12.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Me.Code_produit_regional
        End Get
    End Property

    
    ''' <summary>
    ''' The unit label is the fixed "%" for every row, whatever Mini or Maxi hold.
    ''' </summary>
    Public ReadOnly Property NomUnite As String
        Get
            Return "%"
        End Get
    End Property

#End Region

    Public Overrides Function Clone() As Object
        Dim m As EvremexCDCRegionalContraintProduitRegional = DirectCast(Me.MemberwiseClone(), EvremexCDCRegionalContraintProduitRegional)
        ' MemberwiseClone leaves Etat as the same reference in the copy, so it is replaced here
        ' with the result of Etat.Clone.
        m.Etat = DirectCast(Me.Etat.Clone(), Etat)
        Return m
    End Function
End Class
