' Maps the COMMENTAIRE_CALCUL table, holding Texte_commentaire for a Code_calcul, for LINQ to SQL
' and XmlSerializer. Code_calcul, Code_user, Code_region_user and No_bloc together form the key,
' so one Code_calcul can hold several comment rows, one per No_bloc value. Storage makes LINQ to
' SQL set the private fields directly instead of calling the setters.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="COMMENTAIRE_CALCUL")>
Public Class CommentaireCalcul
    ''' <summary>
    ''' The three key fields are declared together ahead of their properties; their order here has
    ''' no effect on the mapping, which follows the Column attributes.
    ''' </summary>
    Private _Code_calcul As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
    Public Property Code_calcul() As Integer
        Get
            Return Me._Code_calcul
        End Get
        Set(ByVal value As Integer)
            Me._Code_calcul = value
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_user = value
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_region_user = value
        End Set
    End Property


    Private _No_bloc As Integer

    ''' <summary>
    ''' Serialized as NoBloc; this class does not itself order the rows of one Code_calcul by
    ''' No_bloc.
    ''' </summary>
    <Column(Storage:="_No_bloc", IsPrimaryKey:=True)>
    <XmlElement("NoBloc", Namespace:="")> _
    Public Property No_bloc() As Integer
        Get
            Return Me._No_bloc
        End Get
        Set(ByVal value As Integer)
            Me._No_bloc = value
        End Set
    End Property

    Private _Texte_commentaire As String

    ''' <summary>
    ''' Texte_commentaire is a String with no CanBeNull setting and is written to XML as Texte.
    ''' </summary>
    <Column(Storage:="_Texte_commentaire")> _
    <XmlElement("Texte", Namespace:="")> _
    Public Property Texte_commentaire() As String
        Get
            Return Me._Texte_commentaire
        End Get
        Set(ByVal value As String)
            Me._Texte_commentaire = value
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
