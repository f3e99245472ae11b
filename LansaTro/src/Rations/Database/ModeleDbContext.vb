' Maps database tables to LINQ to SQL entity classes for a model, the characteristics and buttons
' placed on its pages, its productions, and calculation actions. ModeleDbContext exposes the four
' model tables as fields. Modele also carries its child rows as lists that are serialized to XML
' but not mapped to columns. Modele.Compare checks the model first, then its Boutons,
' Caracteristiques and Productions, in that order. Each check goes through EstListesEgales and
' EstClassDBEgal, which compare simple-typed properties by reflection. The association properties
' on ModeleBouton and ModeleProduction keep their key fields in step when an entity is assigned,
' and XmlIgnore keeps them out of XML.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization

Namespace Rations.Database
''' <summary>
''' One stored characteristic value for a button on a model page. The row is identified by all seven
''' key columns together: model, user, region user, button, illustration, page and characteristic.
''' Two rows that differ in any one of these are separate rows.
''' </summary>
<Table(Name:="CARACTERISTIQUE_MODELE_BOUTON")> _
      Public Class CaracteristiqueModeleBouton
    ''' <summary>
    ''' Each backing field is named in the Storage of its Column attribute, so LINQ to SQL reads and
    ''' writes the field directly rather than going through the property setter.
    ''' </summary>
    Private _Code_modele As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Code_bouton As Integer
    Private _Code_illustration As Integer
    Private _No_page As Integer
    Private _Code_caracteristique As Integer
    ''' <summary>
    ''' Valeur is mapped with CanBeNull False, so the column is declared as not accepting NULL.
    ''' </summary>
    Private _Valeur As String
    ''' <summary>
    ''' Statut is a nullable byte, and Nothing maps to NULL. Compare always ignores this property.
    ''' </summary>
    Private _Statut As Byte?

    <Column(Storage:="_Code_modele", IsPrimaryKey:=True)>
    Public Property Code_modele() As Integer
        Get
            Return Me._Code_modele
        End Get
        Set(ByVal value As Integer)
            Me._Code_modele = value
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_user = value
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_region_user = value
        End Set
    End Property

    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return Me._Code_bouton
        End Get
        Set(ByVal value As Integer)
            Me._Code_bouton = value
        End Set
    End Property

    <Column(Storage:="_Code_illustration", IsPrimaryKey:=True, CanBeNull:=False)>
    Public Property Code_illustration() As Integer
        Get
            Return Me._Code_illustration
        End Get
        Set(ByVal value As Integer)
            Me._Code_illustration = value
        End Set
    End Property

    <Column(Storage:="_No_page", IsPrimaryKey:=True)>
    Public Property No_page() As Integer
        Get
            Return Me._No_page
        End Get
        Set(ByVal value As Integer)
            Me._No_page = value
        End Set
    End Property

    <Column(Storage:="_Code_caracteristique", IsPrimaryKey:=True)>
    Public Property Code_caracteristique() As Integer
        Get
            Return Me._Code_caracteristique
        End Get
        Set(ByVal value As Integer)
            Me._Code_caracteristique = value
        End Set
    End Property

    <Column(Storage:="_Valeur", CanBeNull:=False)>
    Public Property Valeur() As String
        Get
            Return Me._Valeur
        End Get
        Set(ByVal value As String)
            Me._Valeur = value
        End Set
    End Property

    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            Me._Statut = value
        End Set
    End Property

End Class

''' <summary>
''' A model is identified by the triple Code_modele, Code_user and Code_region_user. ModeleBouton,
''' CaracteristiqueModeleBouton and ModeleProduction all repeat this triple in their own keys.
''' </summary>
<Table(Name:="MODELE")> _
Public Class Modele
    Private _Code_modele As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    ''' <summary>
    ''' Code_technicien is not part of the key but is mapped as a non-null column.
    ''' </summary>
    Private _Code_technicien As Integer
    Private _Nom As String
    Private _Date_creation As DateTime?
    Private _Image_fond As Boolean?
    Private _Nom_ration_imprime As Boolean?
    ''' <summary>
    ''' Each of the three pages has its own nullable step code, and below it its own nullable CI
    ''' level code; Nothing stores NULL.
    ''' </summary>
    Private _Code_etape_page1 As Integer?
    Private _Code_etape_page2 As Integer?
    Private _Code_etape_page3 As Integer?
    Private _Statut As Byte?
    ''' <summary>
    ''' Obsolete is explicitly nullable; Nothing, False and True are three distinct stored states.
    ''' </summary>
    Private _Obsolete As Boolean?
    Private _Code_niveau_CI_page1 As Integer?
    Private _Code_niveau_CI_page2 As Integer?
    Private _Code_niveau_CI_page3 As Integer?

    <Column(Storage:="_Code_modele", IsPrimaryKey:=True)>
    Public Property Code_modele() As Integer
        Get
            Return Me._Code_modele
        End Get
        Set(ByVal value As Integer)
            Me._Code_modele = value
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_user = value
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_region_user = value
        End Set
    End Property

    <Column(Storage:="_Code_technicien", CanBeNull:=False)>
    Public Property Code_technicien() As Integer
        Get
            Return Me._Code_technicien
        End Get
        Set(ByVal value As Integer)
            Me._Code_technicien = value
        End Set
    End Property

    <Column(Storage:="_Nom", CanBeNull:=False)>
    Public Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal value As String)
            Me._Nom = value
        End Set
    End Property

    <Column(Storage:="_Date_creation")>
    Public Property Date_creation() As DateTime?
        Get
            Return Me._Date_creation
        End Get
        Set(ByVal value As DateTime?)
            Me._Date_creation = value
        End Set
    End Property

    <Column(Storage:="_Image_fond")>
    Public Property Image_fond() As Boolean?
        Get
            Return Me._Image_fond
        End Get
        Set(ByVal value As Boolean?)
            Me._Image_fond = value
        End Set
    End Property

    <Column(Storage:="_Nom_ration_imprime")>
    Public Property Nom_ration_imprime() As Boolean?
        Get
            Return Me._Nom_ration_imprime
        End Get
        Set(ByVal value As Boolean?)
            Me._Nom_ration_imprime = value
        End Set
    End Property

    <Column(Storage:="_Code_etape_page1")>
    Public Property Code_etape_page1() As Integer?
        Get
            Return Me._Code_etape_page1
        End Get
        Set(ByVal value As Integer?)
            Me._Code_etape_page1 = value
        End Set
    End Property

    <Column(Storage:="_Code_etape_page2")>
    Public Property Code_etape_page2() As Integer?
        Get
            Return Me._Code_etape_page2
        End Get
        Set(ByVal value As Integer?)
            Me._Code_etape_page2 = value
        End Set
    End Property

    <Column(Storage:="_Code_etape_page3")>
    Public Property Code_etape_page3() As Integer?
        Get
            Return Me._Code_etape_page3
        End Get
        Set(ByVal value As Integer?)
            Me._Code_etape_page3 = value
        End Set
    End Property

    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            Me._Statut = value
        End Set
    End Property

    <Column(Storage:="_Obsolete", CanBeNull:=True)>
    Public Property Obsolete() As Boolean?
        Get
            Return Me._Obsolete
        End Get
        Set(ByVal value As Boolean?)
            Me._Obsolete = value
        End Set
    End Property

    <Column(Storage:="_Code_niveau_CI_page1")>
    Public Property Code_niveau_CI_page1() As Integer?
        Get
            Return Me._Code_niveau_CI_page1
        End Get
        Set(ByVal value As Integer?)
            Me._Code_niveau_CI_page1 = value
        End Set
    End Property

    <Column(Storage:="_Code_niveau_CI_page2")>
    Public Property Code_niveau_CI_page2() As Integer?
        Get
            Return Me._Code_niveau_CI_page2
        End Get
        Set(ByVal value As Integer?)
            Me._Code_niveau_CI_page2 = value
        End Set
    End Property

    <Column(Storage:="_Code_niveau_CI_page3")>
    Public Property Code_niveau_CI_page3() As Integer?
        Get
            Return Me._Code_niveau_CI_page3
        End Get
        Set(ByVal value As Integer?)
            Me._Code_niveau_CI_page3 = value
        End Set
    End Property

    ''' <summary>
    ''' The three lists carry no Column attribute, so LINQ to SQL does not fill or save them and
    ''' they stay Nothing until code assigns them. In XML each list is written as an array whose
    ''' items use the element name given here, and Nothing items are not allowed.
    ''' </summary>
    <XmlArrayItem("CaracteristiqueModele", IsNullable:=False)>
    Public Property Caracteristiques() As List(Of CaracteristiqueModeleBouton)
    <XmlArrayItem("Bouton", IsNullable:=False)>
    Public Property Boutons() As List(Of ModeleBouton)
    <XmlArrayItem("Production", IsNullable:=False)>
    Public Property Productions() As List(Of ModeleProduction)


    ''' <summary>
    ''' Returns True only when the model and all three child lists match, and stops at the first
    ''' difference. A Nothing argument gives False. With avecCodes True (the default),
    ''' EstClassDBEgal skips Code_modele, Code_user and Code_region_user, so a model and a copy
    ''' stored under other codes compare equal. With False, those codes are compared too.
    ''' </summary>
    Public Function Compare(modele As Modele, Optional avecCodes As Boolean = True) As Boolean
        ' Writes the current method name to the log on every call.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(modele) Then Return False
        ' Classe
        If Not EstClassDBEgal(Me, modele, avecCodes) Then Return False
        ' Boutons
        If Not EstListesEgales(Of ModeleBouton)(Me.Boutons, modele.Boutons, avecCodes) Then Return False
        ' Caract
        If Not EstListesEgales(Of CaracteristiqueModeleBouton)(Me.Caracteristiques, modele.Caracteristiques, avecCodes) Then Return False
        ' Production
        If Not EstListesEgales(Of ModeleProduction)(Me.Productions, modele.Productions, avecCodes) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Both lists Nothing counts as equal; exactly one Nothing, or different counts, counts as
    ''' different. Otherwise items are paired by position, so the same buttons in another order
    ''' compare as different. For example, lists of 2 and 3 items return False at the count check
    ''' without comparing any item.
    ''' </summary>
    Private Shared Function EstListesEgales(Of T)(liste1 As IEnumerable(Of T), liste2 As IEnumerable(Of T), avecCodes As Boolean) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(liste1) And Not IsNothing(liste2) Then Return False
        If IsNothing(liste2) And Not IsNothing(liste1) Then Return False
        If IsNothing(liste1) And IsNothing(liste2) Then Return True
        If liste1.Count <> liste2.Count Then Return False

        ' Items are compared pairwise at the same index. Each pair goes through the same property
        ' filter as the model itself, so avecCodes also decides whether the key codes of child
        ' rows are compared.
        For i As Integer = 0 To liste1.Count - 1
            If Not EstClassDBEgal(liste1(i), liste2(i), avecCodes) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Compares two objects property by property, using the properties of elem1's type. A property
    ''' is compared only when FunctionsApplication.IsPrimitiveType accepts its type, its name is not
    ''' Statut, and either avecCodes is False or it is not one of the three model key codes. Values
    ''' are compared with FunctionsApplication.IsEquals. For two ModeleBouton objects with avecCodes
    ''' True, Xpos, Echelle and Code_bouton are compared, but Code_modele and Statut are not.
    ''' </summary>
    Private Shared Function EstClassDBEgal(elem1 As Object, elem2 As Object, avecCodes As Boolean) As Boolean
        Try
            ' Two Nothing values count as equal; exactly one Nothing counts as different.
            If IsNothing(elem1) And IsNothing(elem2) Then
                Return True
            ElseIf IsNothing(elem2) And Not IsNothing(elem1) Or IsNothing(elem1) And Not IsNothing(elem2) Then
                Return False
            End If
            For Each prop As System.Reflection.PropertyInfo In elem1.GetType.GetProperties
                ' An exception while reading or comparing one property is swallowed, and that
                ' property is skipped as though it matched. This includes reading elem2 through a
                ' property of elem1's type when elem2 is of another type.
                Try
                    If FunctionsApplication.IsPrimitiveType(prop.PropertyType) _
                    AndAlso prop.Name <> "Statut" _
                    AndAlso ((Not avecCodes) Or (prop.Name <> "Code_modele" And prop.Name <> "Code_user" And prop.Name <> "Code_region_user")) _
                    AndAlso Not FunctionsApplication.IsEquals(prop.GetValue(elem1, Nothing), prop.GetValue(elem2, Nothing)) Then
                        Return False
                    End If
                Catch exProp As Exception
                End Try
            Next
            ' Reached only when no compared property differed.
            Return True
        Catch ex As Exception
            ' An exception outside the per-property loop is logged and treated as a difference.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Places a button on a model page. The row is keyed by button, the model triple, illustration and
''' page. It holds the button's position, two optional numbers, two texts and a scale.
''' </summary>
<Table(Name:="MODELE_BOUTON")> _
Public Class ModeleBouton
    Private _Code_bouton As Integer
    Private _Code_modele As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Code_illustration As Integer
    Private _No_page As Integer
    Private _Xpos As Integer
    Private _Ypos As Integer
    Private _Valeur1 As Single?
    Private _Valeur2 As Single?
    Private _Texte1 As String
    Private _Texte2 As String
    ''' <summary>
    ''' Echelle is stored as a percentage; Ech converts it to a factor.
    ''' </summary>
    Private _Echelle As Single
    Private _Statut As Byte?

    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return Me._Code_bouton
        End Get
        Set(ByVal value As Integer)
            Me._Code_bouton = value
        End Set
    End Property

    <Column(Storage:="_Code_modele", IsPrimaryKey:=True)>
    Public Property Code_modele() As Integer
        Get
            Return Me._Code_modele
        End Get
        Set(ByVal value As Integer)
            Me._Code_modele = value
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_user = value
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_region_user = value
        End Set
    End Property

    <Column(Storage:="_Code_illustration", IsPrimaryKey:=True, CanBeNull:=False)>
    Public Property Code_illustration() As Integer
        Get
            Return Me._Code_illustration
        End Get
        Set(ByVal value As Integer)
            Me._Code_illustration = value
        End Set
    End Property

    <Column(Storage:="_No_page", IsPrimaryKey:=True)>
    Public Property No_page() As Integer
        Get
            Return Me._No_page
        End Get
        Set(ByVal value As Integer)
            Me._No_page = value
        End Set
    End Property

    <Column(Storage:="_Xpos", CanBeNull:=False)>
    Public Property Xpos() As Integer
        Get
            Return Me._Xpos
        End Get
        Set(ByVal value As Integer)
            Me._Xpos = value
        End Set
    End Property

    <Column(Storage:="_Ypos", CanBeNull:=False)>
    Public Property Ypos() As Integer
        Get
            Return Me._Ypos
        End Get
        Set(ByVal value As Integer)
            Me._Ypos = value
        End Set
    End Property

    <Column(Storage:="_Valeur1")>
    Public Property Valeur1() As Single?
        Get
            Return Me._Valeur1
        End Get
        Set(ByVal value As Single?)
            Me._Valeur1 = value
        End Set
    End Property

    <Column(Storage:="_Valeur2")>
    Public Property Valeur2() As Single?
        Get
            Return Me._Valeur2
        End Get
        Set(ByVal value As Single?)
            Me._Valeur2 = value
        End Set
    End Property

    <Column(Storage:="_Texte1")>
    Public Property Texte1() As String
        Get
            Return Me._Texte1
        End Get
        Set(ByVal value As String)
            Me._Texte1 = value
        End Set
    End Property

    <Column(Storage:="_Texte2")>
    Public Property Texte2() As String
        Get
            Return Me._Texte2
        End Get
        Set(ByVal value As String)
            Me._Texte2 = value
        End Set
    End Property

    <Column(Storage:="_Echelle", CanBeNull:=False)>
    Public Property Echelle() As Single
        Get
            Return Me._Echelle
        End Get
        Set(ByVal value As Single)
            Me._Echelle = value
        End Set
    End Property

    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            Me._Statut = value
        End Set
    End Property

    ''' <summary>Echelle as a factor of the sizes printed in mm: an Echelle of 100 gives 1.</summary>
    Public ReadOnly Property Ech() As Single
        Get
            ' Single division, so an Echelle of 150 gives 1.5 and an Echelle of 0 gives 0.
            Return Me._Echelle / 100
        End Get
    End Property

    ''' <summary>
    ''' This association loads the Bouton whose key matches Code_bouton. The setter copies the
    ''' Bouton's code into the key field so the stored key follows the assigned entity. Assigning
    ''' Nothing clears the entity but leaves Code_bouton unchanged.
    ''' </summary>
    Private _BoutonX As EntityRef(Of Bouton)
    <Association(Storage:="_BoutonX", ThisKey:="Code_bouton"), XmlIgnore()>
    Public Property BoutonX() As Bouton
        Get
            Return Me._BoutonX.Entity
        End Get
        Set(ByVal value As Bouton)
            Me._BoutonX.Entity = value
            If Not IsNothing(value) Then Me._Code_bouton = value.Code_bouton
        End Set
    End Property

    ''' <summary>
    ''' Works the same way as BoutonX, but keeps Code_illustration in step with the assigned
    ''' Illustration.
    ''' </summary>
    Private _IllustrationX As EntityRef(Of Illustration)
    <Association(Storage:="_IllustrationX", ThisKey:="Code_illustration"), XmlIgnore()>
    Public Property IllustrationX() As Illustration
        Get
            Return Me._IllustrationX.Entity
        End Get
        Set(ByVal value As Illustration)
            Me._IllustrationX.Entity = value
            If Not IsNothing(value) Then Me._Code_illustration = value.Code_illustration
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property from origin by reflection. This includes the key codes
    ''' and the BoutonX and IllustrationX association properties, whose setters can overwrite
    ''' Code_bouton and Code_illustration again when they are set to a non-Nothing entity. A Nothing
    ''' origin leaves this object untouched.
    ''' </summary>
    Public Sub CopyFrom(ByVal origin As ModeleBouton)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                ' A property whose read or write throws is skipped silently, and the loop
                ' continues with the next one.
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub
End Class
''' <summary>
''' Exposes the mapped tables for Modele and its three child classes as public fields. ActionCalcul
''' has no table field here.
''' </summary>
Public Class ModeleDbContext
    Inherits DbContext

    Public CaracteristiqueModeleBouton As Table(Of CaracteristiqueModeleBouton)
    Public Modele As Table(Of Modele)
    Public ModeleBouton As Table(Of ModeleBouton)
    Public ModeleProduction As Table(Of ModeleProduction)
End Class

''' <summary>
''' Links a production to a model, keyed by the production code together with the model triple.
''' </summary>
<Table(Name:="MODELE_PRODUCTION")> _
Public Class ModeleProduction
    Private _Code_production As Integer
    Private _Code_modele As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Statut As Byte?

    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return Me._Code_production
        End Get
        Set(ByVal value As Integer)
            Me._Code_production = value
        End Set
    End Property

    <Column(Storage:="_Code_modele", IsPrimaryKey:=True)>
    Public Property Code_modele() As Integer
        Get
            Return Me._Code_modele
        End Get
        Set(ByVal value As Integer)
            Me._Code_modele = value
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_user = value
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_region_user = value
        End Set
    End Property

    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            Me._Statut = value
        End Set
    End Property

    ''' <summary>
    ''' The association joins on all three model key columns. However, the setter copies only
    ''' Code_modele from the assigned Modele, so Code_user and Code_region_user keep whatever values
    ''' they already held. Assigning Nothing changes no key.
    ''' </summary>
    Private _ModeleX As EntityRef(Of Modele)
    <Association(Storage:="_ModeleX", ThisKey:="Code_modele,Code_user,Code_region_user"), XmlIgnore()> _
    Public Property ModeleX() As Modele
        Get
            Return Me._ModeleX.Entity
        End Get
        Set(ByVal value As Modele)
            Me._ModeleX.Entity = value
            If Not IsNothing(value) Then
                Me._Code_modele = value.Code_modele
            End If
        End Set
    End Property
End Class

''' <summary>
''' A calculation action, with a full name, a short name and a description, keyed by
''' Code_action_calcul.
''' </summary>
<Table(Name:="ACTION_CALCUL")> _
Public Class ActionCalcul
    Private _Code_action_calcul As Integer
    Private _Nom As String
    Private _Nom_court As String
    Private _Description As String
    Private _Statut As Byte?

    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)>
    Public Property Code_action_calcul() As Integer
        Get
            Return Me._Code_action_calcul
        End Get
        Set(ByVal value As Integer)
            Me._Code_action_calcul = value
        End Set
    End Property

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal value As String)
            Me._Nom = value
        End Set
    End Property

    <Column(Storage:="_Nom_court")>
    Public Property Nom_court() As String
        Get
            Return Me._Nom_court
        End Get
        Set(ByVal value As String)
            Me._Nom_court = value
        End Set
    End Property

    <Column(Storage:="_Description")>
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
        End Set
    End Property

    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            Me._Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Etat has no Column attribute and is marked XmlIgnore, so it is kept neither in the database
    ''' nor in XML. Each instance starts with its own new Etat.
    ''' </summary>
    <XmlIgnore()> Public Property Etat As New Etat

    ''' <summary>
    ''' Caches the translated name; an empty string means it has not been looked up yet.
    ''' </summary>
    Private _NomTraduction As String = ""
    Public ReadOnly Property NomTraduction As String
        Get
            ' The lookup passes the code and the upper-cased type name, for example RenvoieNom(3,
            ' "ACTIONCALCUL") for code 3. If RenvoieNom returns an empty string or Nothing, the
            ' test stays true and the lookup runs again on the next read.
            If _NomTraduction = "" Then
                _NomTraduction = RenvoieNom(Code_action_calcul, UCase(Me.GetType().Name))
            End If
            Return _NomTraduction
        End Get
    End Property
End Class

End Namespace
