' Maps the CALCUL_LIGNE_INDICATEUR_ECONOMIQUE table for LINQ to SQL and XmlSerializer, and adds a
' helper type that resolves the display name of a Code_ligne_indicateur_economique. Each row holds
' a Single Valeur for one Code_ligne_indicateur_economique at one Code_etape_calcul, Niveau and
' Robot setting. Of the nine mapped members, all but Valeur and Statut belong to the primary key.
' LigneIndicateurEconomiqueX wraps the row's code in a LigneIndicateurEconomique, whose
' NomTraduction asks GestionDonnees.RenvoieNom for the name under the table key
' LIGNE_INDICATEUR_ECONOMIQUE.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization
Namespace Rations.Database
<Table(Name:="CALCUL_LIGNE_INDICATEUR_ECONOMIQUE")>
Partial Public Class CalculLigneIndicateurEconomique
    Private _Code_ligne_indicateur_economique As Integer
    <Column(Storage:="_Code_ligne_indicateur_economique", IsPrimaryKey:=True)>
    <XmlElement("Code", Namespace:="")> _
    Public Property Code_ligne_indicateur_economique() As Integer
        Get
            Return Me._Code_ligne_indicateur_economique
        End Get
        Set(ByVal value As Integer)
            Me._Code_ligne_indicateur_economique = value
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

    Private _Code_etape_calcul As Integer
    ''' <summary>
    ''' Code_etape_calcul, Niveau and Robot extend the key, so one Code_ligne_indicateur_economique
    ''' can carry a separate Valeur for each step, Niveau and Robot flag of one Code_calcul.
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

    ''' <summary>
    ''' Not mapped to a column and, being read-only, not written by XmlSerializer; each read builds
    ''' a new LigneIndicateurEconomique holding only the current code, so edits to the returned
    ''' object do not reach this row.
    ''' </summary>
    Public ReadOnly Property LigneIndicateurEconomiqueX As LigneIndicateurEconomique
        Get
            Return New LigneIndicateurEconomique With {.Code_ligne_indicateur_economique = Code_ligne_indicateur_economique}
        End Get
    End Property

End Class

''' <summary>
''' An economic indicator line (LIGNE_INDICATEUR_ECONOMIQUE), named through the translations.
''' </summary>
Public Class LigneIndicateurEconomique
    ''' <summary>
    ''' This code is the object's only state; if never set it stays 0, and that 0 is passed to
    ''' RenvoieNom as is.
    ''' </summary>
    Public Property Code_ligne_indicateur_economique As Integer

    ''' <summary>
    ''' Computed on every read with no caching, so each read calls GestionDonnees.RenvoieNom again
    ''' with the current code and the table name LIGNE_INDICATEUR_ECONOMIQUE.
    ''' </summary>
    Public ReadOnly Property NomTraduction As String
        Get
            Return GestionDonnees.RenvoieNom(Code_ligne_indicateur_economique, "LIGNE_INDICATEUR_ECONOMIQUE")
        End Get
    End Property
End Class
End Namespace
