' Maps the CALCUL_APPORT_BESOIN table for LINQ to SQL and XmlSerializer: each row holds a nullable
' Apport and Besoin for one Code_nutriment within a Code_calcul. The primary key is composite:
' Code_nutriment, Code_calcul, Code_user, Code_region_user, Code_etape_calcul, Niveau and Robot
' together identify a row. LINQ to SQL's identity tracking therefore treats two objects as the
' same row only when all seven values match. Because every Column attribute sets Storage, values
' loaded from the database go straight into the private fields and skip the property setters.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="CALCUL_APPORT_BESOIN")>
Public Class CalculApportBesoin
    Private _Code_nutriment As Integer

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
    <XmlElement("CodeNutriment", Namespace:="")> _
    Public Property Code_nutriment() As Integer
        Get
            Return Me._Code_nutriment
        End Get
        Set(ByVal value As Integer)
            Me._Code_nutriment = value
        End Set
    End Property

    Private _Code_calcul As Integer

    <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
    Public Property Code_calcul() As Integer
        Get
            Return Me._Code_calcul
        End Get
        Set(ByVal value As Integer)
            Me._Code_calcul = value
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_user = value
        End Set
    End Property

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_region_user = value
        End Set
    End Property

    ''' <summary>
    ''' Apport and Besoin are Nullable(Of Single) with CanBeNull, so a missing database value stays
    ''' Nothing rather than becoming 0.
    ''' </summary>
    Private _Apport As System.Nullable(Of Single)

    <Column(Storage:="_Apport", CanBeNull:=True)> _
    <XmlElement("Apport", Namespace:="")> _
    Public Property Apport() As System.Nullable(Of Single)
        Get
            Return Me._Apport
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            Me._Apport = value
        End Set
    End Property

    Private _Besoin As System.Nullable(Of Single)

    <Column(Storage:="_Besoin", CanBeNull:=True)> _
    <XmlElement("Besoin", Namespace:="")> _
    Public Property Besoin() As System.Nullable(Of Single)
        Get
            Return Me._Besoin
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            Me._Besoin = value
        End Set
    End Property

    Private _Code_etape_calcul As Integer

    ''' <summary>
    ''' Code_etape_calcul is part of the key, so the same Code_nutriment can carry separate Apport
    ''' and Besoin values for each Code_etape_calcul of one Code_calcul.
    ''' </summary>
    <Column(Storage:="_Code_etape_calcul", IsPrimaryKey:=True)> _
    <XmlElement("CodeEtapeCalcul", Namespace:="")> _
    Public Property Code_etape_calcul() As Integer
        Get
            Return Me._Code_etape_calcul
        End Get
        Set(ByVal value As Integer)
            Me._Code_etape_calcul = value
        End Set
    End Property

    Private _Niveau As System.Nullable(Of Integer)
    ''' <summary>
    ''' Niveau also belongs to the key, so rows that differ only by Niveau are distinct rows.
    ''' </summary>
    <Column(Storage:="_Niveau", IsPrimaryKey:=True)>
    <XmlElement("Niveau", Namespace:="")> _
    Public Property Niveau() As System.Nullable(Of Integer)
        Get
            Return Me._Niveau
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Niveau = value
        End Set
    End Property

    Private _Robot As Boolean
    ''' <summary>
    ''' Robot is a key member as well: for one Code_nutriment, Code_etape_calcul and Niveau there
    ''' may be one row with Robot False and another with Robot True.
    ''' </summary>
    <Column(Storage:="_Robot", IsPrimaryKey:=True)>
    <XmlElement("Robot", Namespace:="")> _
    Public Property Robot() As Boolean
        Get
            Return Me._Robot
        End Get
        Set(ByVal value As Boolean)
            Me._Robot = value
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    <Column(Storage:="_Statut")> _
    Public Property Statut() As System.Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As System.Nullable(Of Byte))
            Me._Statut = value
        End Set
    End Property

End Class
End Namespace
