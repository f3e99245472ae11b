' Abstract base for products that subclasses place at mondial, national, regional or farmer level.
' Subclasses supply the code, table name, origin linking and attribute properties. The base turns
' the subclass code into the inherited Code, provides default display flags, and classifies a
' product by runtime type into a location or by category number into the MSFI or mineral families.
Imports LansaTro.Classe_Enumeration
Imports LansaTro.Declarations
Imports System.Windows
Imports LansaTro.dbHelpers

Public MustInherit Class ProduitCommun
    Inherits SelectableItem

    Public ListeObjectifs As List(Of ObjectifMineral)
    Public ListeTypesFourrages As List(Of TypeFourrage)

    Public MustOverride Sub SetNewCode()
    Public MustOverride Sub SetCodeEntite()

    ' Attributes
    Public MustOverride Property Nom As String
    Public MustOverride Property Obsolete As Boolean
    Public MustOverride Property Code_gamme_mineral As Integer?
    Public MustOverride Property Code_categorie As Integer
    Public MustOverride Property GammeMineralX As GammeMineral
    Public MustOverride Property Date_modif As DateTime?
    Public MustOverride Property Date_creation As DateTime?
    Public MustOverride Property Statut As Byte?

    Public MustOverride Function GetCode() As Integer

    ''' <summary>
    ''' The inherited code is whatever the subclass GetCode returns, recomputed on every read and
    ''' not cached here.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return GetCode()
        End Get
    End Property

    Public Overridable ReadOnly Property CategorieDisponible As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Mineral controls stay hidden unless a subclass overrides or sets these.
    ''' </summary>
    Public Overridable ReadOnly Property MineralCarteVisibility As Visibility
        Get
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Hidden by default; the farmer product shows it from its dosage.</summary>
    Private _mineralVisibility As Visibility = Visibility.Collapsed
    ''' <summary>
    ''' Unlike the card visibility, this flag is writable, so callers can toggle it; it starts
    ''' Collapsed from its backing field.
    ''' </summary>
    Public Overridable Property MineralVisibility As Visibility
        Get
            Return _mineralVisibility
        End Get
        Set(ByVal value As Visibility)
            _mineralVisibility = value
        End Set
    End Property

    ' Default functions
    Public MustOverride Sub SetOrigine(ByVal source As ProduitCommun)
    Public MustOverride Sub SupprimerOrigine()
    Public MustOverride Function GetTable() As String
    ''' <summary>
    ''' Does nothing by default; only overriding subclasses react to the automatic-update flag.
    ''' </summary>
    Public Overridable Sub SetTransfertManuel(ByVal majAutomatique As Boolean)
    End Sub

#Region "Fonctions"

    ''' <summary>
    ''' Type tests run in order and the first match wins; a Produit or any unlisted subtype falls
    ''' through to ELEVEUR, so a location is always returned.
    ''' </summary>
    Public Shared Function RenvoieLocation(ByVal source As ProduitCommun) As Declarations.Location

        If TypeOf source Is ProduitMondial Then
            Return Declarations.Location.MONDIAL
        ElseIf TypeOf source Is ProduitNational Then
            Return Declarations.Location.NATIONAL
        ElseIf TypeOf source Is ProduitRegional Then
            Return Declarations.Location.REGIONAL
        ElseIf TypeOf source Is Produit Then
            Return Declarations.Location.ELEVEUR
        Else
            Return Declarations.Location.ELEVEUR
        End If
    End Function


    Public Function EstUnTypeMSFI() As Boolean
        If IsNothing(Code_categorie) Then Return False
        ' Example: category 4 gives True and category 8 gives False; this set shares no value with
        ' EstUnTypeMineral, so no category is both.
        Select Case Code_categorie
            Case 3, 4, 5, 10
                Return True
            Case Else
                Return False
        End Select
    End Function


    Public Function EstUnTypeMineral() As Boolean
        If IsNothing(Code_categorie) Then Return False
        ' Category 3 gives False here but True in EstUnTypeMSFI.
        Select Case Code_categorie
            Case 0, 8, 9, 11
                Return True
            Case Else
                Return False
        End Select
    End Function
#End Region

End Class
