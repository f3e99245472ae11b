' Maps one row of the QUANTITE_CALCUL table to a LINQ to SQL entity. The same class is also an
' XML-serializable type for the ration export. Each column property reads and writes a private
' field. The Storage setting in each Column attribute lets LINQ to SQL load and save that field
' directly, not through the property. Rows are keyed by four integer columns together, and the
' XmlElement names set the element names the export uses. The class is Partial, so more members
' can be declared in another part.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization

Namespace Rations.Database
    <Table(Name:="QUANTITE_CALCUL")>
    Partial Public Class QuantiteCalcul
        ' Code calcul
        Private _Code_calcul As Integer
        ''' <summary>
        ''' Code_calcul is one of four IsPrimaryKey columns. A row is identified only by
        ''' Code_calcul, Code_user, Code_region_user and Code_produit together. So two rows for the
        ''' same product and Code_calcul but a different Code_user are distinct rows.
        ''' </summary>
        <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> Public Property Code_calcul As Integer
            Get
                Return Me._Code_calcul
            End Get
            Set(ByVal value As Integer)
                Me._Code_calcul = value
            End Set
        End Property

        ' Code user
        Private _Code_user As Integer
        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> Public Property Code_user As Integer
            Get
                Return Me._Code_user
            End Get
            Set(ByVal value As Integer)
                Me._Code_user = value
            End Set
        End Property

        ' Code region
        Private _Code_region_user As Integer
        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> Public Property Code_region_user As Integer
            Get
                Return Me._Code_region_user
            End Get
            Set(ByVal value As Integer)
                Me._Code_region_user = value
            End Set
        End Property

        ' Code produit
        Private _Code_produit As Integer
        ''' <summary>
        ''' Code_produit is both part of the key and exported as CodeProduit. The three key columns
        ''' above carry no XmlElement, so XmlSerializer writes them under their property names.
        ''' </summary>
        <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> <XmlElement("CodeProduit", Namespace:="")> Public Property Code_produit As Integer
            Get
                Return Me._Code_produit
            End Get
            Set(ByVal value As Integer)
                Me._Code_produit = value
            End Set
        End Property

        ' Quantite_MS
        Private _Quantite_MS As Single
        ''' <summary>
        ''' Quantite_MS and Quantite_MB are non-nullable Single columns marked CanBeNull False. A
        ''' new instance holds 0 in both until they are set.
        ''' </summary>
        <Column(Storage:="_Quantite_MS", CanBeNull:=False)> <XmlElement("QuantiteMs", Namespace:="")> Public Property Quantite_MS As Single
            Get
                Return Me._Quantite_MS
            End Get
            Set(ByVal value As Single)
                Me._Quantite_MS = value
            End Set
        End Property

        ' Quantite_MB
        Private _Quantite_MB As Single
        <Column(Storage:="_Quantite_MB", CanBeNull:=False)> <XmlElement("QuantiteMb", Namespace:="")> Public Property Quantite_MB As Single
            Get
                Return Me._Quantite_MB
            End Get
            Set(ByVal value As Single)
                Me._Quantite_MB = value
            End Set
        End Property

        ' Prix_kg
        Private _Prix_kg As Single?
        ''' <summary>
        ''' The nullable types from here on map columns that may hold null. Nothing stays distinct
        ''' from 0 or False, so an unset Prix_kg is never read as a zero price.
        ''' </summary>
        <Column(Storage:="_Prix_kg")> <XmlElement("PrixKg", Namespace:="")> Public Property Prix_kg As Single?
            Get
                Return Me._Prix_kg
            End Get
            Set(ByVal value As Single?)
                Me._Prix_kg = value
            End Set
        End Property

        ' Prix_ms
        Private _Prix_ms As Boolean?
        <Column(Storage:="_Prix_ms")> <XmlElement("PrixMs", Namespace:="")> Public Property Prix_ms As Boolean?
            Get
                Return Me._Prix_ms
            End Get
            Set(ByVal value As Boolean?)
                Me._Prix_ms = value
            End Set
        End Property

        ' Code_ingestibilite
        Private _Code_ingestibilite As Integer?
        <Column(Storage:="_Code_ingestibilite")> <XmlElement("CodeIngestibilite", Namespace:="")> Public Property Code_ingestibilite As Integer?
            Get
                Return Me._Code_ingestibilite
            End Get
            Set(ByVal value As Integer?)
                Me._Code_ingestibilite = value
            End Set
        End Property

        ' Ingestibilite
        Private _Ingestibilite As Boolean?
        <Column(Storage:="_Ingestibilite")> <XmlElement("Ingestibilite", Namespace:="")> Public Property Ingestibilite As Boolean?
            Get
                Return Me._Ingestibilite
            End Get
            Set(ByVal value As Boolean?)
                Me._Ingestibilite = value
            End Set
        End Property

        ' No_ordre
        Private _No_ordre As Integer
        <Column(Storage:="_No_ordre", CanBeNull:=False)> <XmlElement("NoOrdre", Namespace:="")> Public Property No_ordre As Integer
            Get
                Return Me._No_ordre
            End Get
            Set(ByVal value As Integer)
                Me._No_ordre = value
            End Set
        End Property

        ' Statut
        Private _Statut As Byte?
        ''' <summary>
        ''' Statut has no XmlElement attribute, so it is serialized under its own property name.
        ''' </summary>
        <Column(Storage:="_Statut")> Public Property Statut As Byte?
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As Byte?)
                Me._Statut = value
            End Set
        End Property

    End Class
End Namespace
