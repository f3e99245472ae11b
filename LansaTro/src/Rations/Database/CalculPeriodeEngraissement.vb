' Maps the CALCUL_PERIODE_ENGRAISSEMENT table for LINQ to SQL and XmlSerializer: each row stores a
' Single Valeur for one Code_critere within one Code_periode of a Code_calcul. Five integer
' members form the composite primary key: Code_periode, Code_critere, Code_calcul, Code_user and
' Code_region_user. The same Code_critere can therefore hold a different Valeur in each
' Code_periode. LINQ to SQL fills the private Storage fields directly, so logic added to the
' setters would not run on load.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="CALCUL_PERIODE_ENGRAISSEMENT")>
Public Class CalculPeriodeEngraissement
    Private _Code_periode As Integer

    <Column(Storage:="_Code_periode", IsPrimaryKey:=True)>
    <XmlElement("CodePeriode", Namespace:="")> _
    Public Property Code_periode() As Integer
        Get
            Return Me._Code_periode
        End Get
        Set(ByVal value As Integer)
            Me._Code_periode = value
        End Set
    End Property

    Private _Code_critere As Integer

    ''' <summary>
    ''' Unlike CalculCritere, the criterion code here is serialized as CodeCritere, leaving
    ''' CodePeriode as the element name of Code_periode.
    ''' </summary>
    <Column(Storage:="_Code_critere", IsPrimaryKey:=True)> _
    <XmlElement("CodeCritere", Namespace:="")> _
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
    ''' Non-nullable in both the mapping and the type; a row built in code without setting Valeur
    ''' stores 0.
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
    ''' As in the other tables here, Statut is outside the key and may be Nothing.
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
