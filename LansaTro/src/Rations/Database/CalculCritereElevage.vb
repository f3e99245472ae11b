' Maps the CALCUL_CRITERE_ELEVAGE table for LINQ to SQL and XML serialization: each row stores a
' Single Valeur for one Code_critere_elevage in a Code_calcul. The primary key spans
' Code_critere_elevage, Code_calcul, Code_user and Code_region_user, so one Code_calcul owned by
' one user and region holds at most one value per Code_critere_elevage. Because Storage is set on
' each Column, LINQ to SQL assigns the private fields directly.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="CALCUL_CRITERE_ELEVAGE")>
Public Class CalculCritereElevage
    Private _Code_critere_elevage As Integer

    ''' <summary>
    ''' Written to XML as Code, the same element name CalculCritere and CalculCritereEconomique give
    ''' their own codes.
    ''' </summary>
    <Column(Storage:="_Code_critere_elevage", IsPrimaryKey:=True)>
    <XmlElement("Code", Namespace:="")> _
    Public Property Code_critere_elevage() As Integer
        Get
            Return Me._Code_critere_elevage
        End Get
        Set(ByVal value As Integer)
            Me._Code_critere_elevage = value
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

    Private _Valeur As Single
    ''' <summary>
    ''' CanBeNull:=False matches the non-nullable Single; an unset Valeur is 0.
    ''' </summary>
    <Column(Storage:="_Valeur", CanBeNull:=False)> _
    <XmlElement("Valeur", Namespace:="")> _
    Public Property Valeur() As Single
        Get
            Return Me._Valeur
        End Get
        Set(ByVal value As Single)
            Me._Valeur = value
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    ''' <summary>
    ''' Statut is Nullable(Of Byte) and outside the key, so a row may leave it as Nothing.
    ''' </summary>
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
