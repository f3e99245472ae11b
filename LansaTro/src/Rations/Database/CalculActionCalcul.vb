' Maps one row of the CALCUL_ACTION_CALCUL table for LINQ to SQL and gives XmlSerializer its
' element names. A row is identified by its four integer key columns taken together, so two rows
' may share a Code_calcul as long as one of the other key values differs. Each Column attribute
' names a Storage field, so LINQ to SQL reads and writes the private fields directly rather than
' going through the setters.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="CALCUL_ACTION_CALCUL")>
Partial Public Class CalculActionCalcul
    Private _Code_action_calcul As Integer

    ''' <summary>
    ''' Only this key member has an explicit XML element name; the other public read/write
    ''' properties are serialized under their own property names.
    ''' </summary>
    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)>
    <XmlElement("CodeActionCalcul", Namespace:="")> _
    Public Property Code_action_calcul() As Integer
        Get
            Return Me._Code_action_calcul
        End Get
        Set(ByVal value As Integer)
            Me._Code_action_calcul = value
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
