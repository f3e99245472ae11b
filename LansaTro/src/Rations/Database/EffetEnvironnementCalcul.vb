' Maps the EFFET_ENVIRONNEMENT_CALCUL table for LINQ to SQL and XmlSerializer. Every mapped member
' except Statut belongs to the primary key, so beyond Statut a row carries no data outside its
' key. Its content is the combination of Batiment, Eau and Paille codes recorded for one
' Code_calcul, Code_user and Code_region_user. The private fields are the Column Storage targets,
' which LINQ to SQL assigns without calling the setters.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="EFFET_ENVIRONNEMENT_CALCUL")>
Public Class EffetEnvironnementCalcul
    Private _Code_calcul As Integer

    ''' <summary>
    ''' Code_calcul, Code_user and Code_region_user carry no XmlElement and are serialized under
    ''' their property names.
    ''' </summary>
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

    Private _Batiment As Integer
    ''' <summary>
    ''' Batiment, Eau and Paille are integer key members, so one Code_calcul can hold several rows
    ''' as long as each has a different combination of the three.
    ''' </summary>
    <Column(Storage:="_Batiment", IsPrimaryKey:=True)> _
    <XmlElement("Batiment", Namespace:="")> _
    Public Property Batiment() As Integer
        Get
            Return Me._Batiment
        End Get
        Set(ByVal value As Integer)
            Me._Batiment = value
        End Set
    End Property

    Private _Eau As Integer
    <Column(Storage:="_Eau", IsPrimaryKey:=True)> _
    <XmlElement("Eau", Namespace:="")> _
    Public Property Eau() As Integer
        Get
            Return Me._Eau
        End Get
        Set(ByVal value As Integer)
            Me._Eau = value
        End Set
    End Property

    Private _Paille As Integer
    <Column(Storage:="_Paille", IsPrimaryKey:=True)> _
    <XmlElement("Paille", Namespace:="")> _
    Public Property Paille() As Integer
        Get
            Return Me._Paille
        End Get
        Set(ByVal value As Integer)
            Me._Paille = value
        End Set
    End Property



    ''' <summary>
    ''' Statut is the only non-key column and may be Nothing.
    ''' </summary>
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
