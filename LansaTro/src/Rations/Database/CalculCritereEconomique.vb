' Maps the CALCUL_CRITERE_ECONOMIQUE table for LINQ to SQL and XmlSerializer, storing one
' non-nullable Single Valeur for each Code_critere_economique within a Code_calcul.
' Code_critere_economique, Code_calcul, Code_user and Code_region_user are all key members, so the
' same Code_critere_economique may appear once per Code_calcul and owner pair. Column attributes
' point at private Storage fields, which LINQ to SQL fills directly without calling the setters.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="CALCUL_CRITERE_ECONOMIQUE")>
Public Class CalculCritereEconomique
    Private _Code_critere_economique As Integer
    ''' <summary>
    ''' Serialized as element Code with an empty namespace; Code_calcul, Code_user and
    ''' Code_region_user carry no XmlElement and are serialized under their property names.
    ''' </summary>
    <Column(Storage:="_Code_critere_economique", IsPrimaryKey:=True)>
    <XmlElement("Code", Namespace:="")> _
    Public Property Code_critere_economique() As Integer
        Get
            Return Me._Code_critere_economique
        End Get
        Set(ByVal value As Integer)
            Me._Code_critere_economique = value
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
    ''' Valeur cannot be null in the mapping; as a plain Single it defaults to 0 until set.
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
