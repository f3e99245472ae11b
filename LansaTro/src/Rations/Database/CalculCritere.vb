' Maps the CALCUL_CRITERE table for LINQ to SQL and XmlSerializer, holding one Single Valeur per
' Code_critere for a given Code_calcul, Code_user and Code_region_user. The four integer columns
' together form the primary key, so one Code_calcul and owner pair holds at most one row per
' Code_critere. LINQ to SQL writes loaded values into the private Storage fields directly,
' bypassing the setters.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="CALCUL_CRITERE")>
Public Class CalculCritere
    Private _Code_critere As Integer

    ''' <summary>
    ''' The key is written to XML as element Code, the same element name CalculCritereEconomique and
    ''' CalculCritereElevage use for their own codes.
    ''' </summary>
    <Column(Storage:="_Code_critere", IsPrimaryKey:=True)>
    <XmlElement("Code", Namespace:="")> _
    Public Property Code_critere() As Integer
        Get
            Return Me._Code_critere
        End Get
        Set(ByVal value As Integer)
            Me._Code_critere = value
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
    ''' Valeur is mapped as not nullable, so a new object whose Valeur is never assigned carries 0.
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
