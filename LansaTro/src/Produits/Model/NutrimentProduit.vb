' Represents one nutrient value of a product as a bindable view model: a fixed code, name and
' unit, an editable value and Ms flag, and the location that manages the nutrient. Edits to the
' value or the flag go through one common path. Outside rations, that path hands management to the
' current location and raises NutrimentChanged, then sends the property-change notification. The
' first edit also records the value held before it. The ICompatibiliteNutriment members expose the
' same data read-only to code that works through that interface.
Imports System.Reflection
Imports LansaTro.DAO
Imports LansaTro.Enumerations

Namespace Produits.Model
    Public Class NutrimentProduit
        Inherits MyBaseViewModel

        Implements ICompatibiliteNutriment
        Implements ICloneable

#Region "Events & Delegates"
        '
        Public Event MsChanged()
        Public Event NutrimentChanged()
#End Region

#Region "Read/Write Fields"
        '
#Region "Read only fields"
        Private ReadOnly _code As Integer
        Private ReadOnly _nom As String

        '
        Private _valeur As Single?
        ''' <summary>
        ''' Together these keep the value from before the first edit. Once the flag is set, later
        ''' edits leave _valeurPrecedente alone.
        ''' </summary>
        Private _valeurPrecedenteModifie As Boolean = False
        Private _valeurPrecedente As Single?
        Private _ms As Boolean
        Private _gerePar As EnumsApplication.Location
        '
        Private ReadOnly _ration As Boolean
        Private ReadOnly _location As EnumsApplication.Location
        Private ReadOnly _nomUnite As String
        Private ReadOnly _etat As New Etat

#End Region


#End Region

#Region "Properties"
        Public ReadOnly Property Code() As Integer
            Get
                Return _code
            End Get
        End Property
        '
        Public ReadOnly Property Nom() As String
            Get
                Return _nom
            End Get
        End Property
        '
        Public Property Valeur() As Single?
            Get
                Return _valeur
            End Get
            Set
                If FunctionsApplication.IsEquals(value, _valeur) Then Exit Property
                ' Example: a nutrient loaded with 5 is set to 7 and then to 9. ValeurPrecedente is
                ' 5 after both edits. If the loaded value was Nothing, ValeurPrecedente stays
                ' Nothing.
                If Not _valeurPrecedenteModifie Then
                    _valeurPrecedente = _valeur
                    _valeurPrecedenteModifie = True
                End If
                _valeur = value
                ' Events fire in this order: NutrimentChanged from OnElementChanged, then
                ' MsChanged (only for the nutrient whose code is 1), then the property-change
                ' notification.
                OnElementChanged()
                If (Code = 1) Then RaiseEvent MsChanged()
                OnPropertyChanged(MethodBase.GetCurrentMethod)
            End Set
        End Property
        '
        Public ReadOnly Property ValeurPrecedente As Single?
            Get
                Return _valeurPrecedente
            End Get
        End Property

        '
        Public Property Ms() As Boolean
            Get
                Return _ms
            End Get
            Set
                ' Follows the same path as Valeur, but does not track the previous value and never
                ' raises MsChanged.
                If FunctionsApplication.IsEquals(_ms, value) Then Exit Property
                _ms = value
                OnElementChanged()
                OnPropertyChanged(MethodBase.GetCurrentMethod)
            End Set
        End Property

        '
        Public ReadOnly Property GerePar() As EnumsApplication.Location
            Get
                Return _gerePar
            End Get
        End Property
        '
        Public ReadOnly Property NomUnite() As String
            Get
                Return _nomUnite
            End Get
        End Property
        '
        Public ReadOnly Property Etat() As Etat
            Get
                Return _etat
            End Get
        End Property

#End Region

#Region "Constructeur"

        Public Sub New(code As Integer, valeur As Single?, ms As Boolean, gerePar As String, nom As String, nomUnite As String, ration As Boolean, location As EnumsApplication.Location)
            _code = code
            _valeur = valeur
            _ms = ms
            ' The text code is resolved using the constructor's location as the fallback.
            _gerePar = ConverteGerePar(gerePar, location)
            _nom = nom
            _nomUnite = nomUnite
            _ration = ration
            _location = location
        End Sub


        Private Function ConverteGerePar(ByVal valeur As String, ByVal locationParDefaut As EnumsApplication.Location) As EnumsApplication.Location
            ' Unknown letters, an empty string and Nothing all fall through to the default
            ' location. "T" gives ELEVEUR, which GereParTxt maps back to "T".
            Select Case valeur
                Case "N"
                    Return EnumsApplication.Location.NATIONAL
                Case "M"
                    Return EnumsApplication.Location.MONDIAL
                Case "R"
                    Return EnumsApplication.Location.REGIONAL
                Case "T"
                    Return EnumsApplication.Location.ELEVEUR
                Case Else
                    Return locationParDefaut
            End Select
        End Function


#End Region

#Region "Méthodes internes"

        Private Sub OnElementChanged()
            ' For a product that is not a ration, any edit reassigns management to the location
            ' this object was created with. For example, a nutrient read with "M" and edited in
            ' REGIONAL becomes REGIONAL. Ration nutrients keep their original manager.
            If Not _ration Then _gerePar = _location
            RaiseEvent NutrimentChanged()
        End Sub

#End Region

#Region "ICloneable Membres"

        '
        ''' <summary>
        ''' Duplique le produit.
        ''' <para>- Cette méthode (Clone) est nécessaire afin de pouvoir dupliquer les objets Infrastructure. C'est la pratique Microsoft à adopter dès que l'on veut dupliquer un objet.</para>
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' The clone keeps the previous-value flag and value, so its first edit records no new
            ' previous value. MemberwiseClone also copies the events' delegate fields, so handlers
            ' attached to the original receive the clone's events too.
            Clone = Me.MemberwiseClone()
        End Function

#End Region

#Region "Membres"
        '
        Public ReadOnly Property GereParTxt As String
            Get
                ' Built from _gerePar. Any location other than MONDIAL, NATIONAL or
                ' REGIONAL, ELEVEUR included, gives "T".
                Select Case _gerePar
                    Case EnumsApplication.Location.MONDIAL
                        Return "M"
                    Case EnumsApplication.Location.NATIONAL
                        Return "N"
                    Case EnumsApplication.Location.REGIONAL
                        Return "R"
                    Case Else
                        Return "T"
                End Select
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The interface setters are empty: assignments through ICompatibiliteNutriment are
        ''' discarded and raise no events.
        ''' </summary>
        Public Property CodeNutriment As Integer Implements ICompatibiliteNutriment.CodeNutriment
            Get
                Return _code
            End Get
            Set
                'pas de set utilisé
            End Set
        End Property

        Public Property NomNutriment As String Implements ICompatibiliteNutriment.NomNutriment
            Get
                Return _nom
            End Get
            Set
                'pas de set utilisé
            End Set
        End Property

        Private Property ICompatibiliteNutriment_NomUnite As String
            Get
                Return _nomUnite
            End Get
            Set
                'pas de set utilisé
            End Set
        End Property

        '
        Private Property ICompatibiliteNutriment_Valeur As Single? Implements ICompatibiliteNutriment.Valeur
            Get
                ' Private, so it can be reached only through the interface. It returns the stored
                ' value directly.
                Return _valeur
            End Get
            Set
                'pas de set utilisé
            End Set
        End Property

        Private _ParametreNutriment As ParametresNutriment
        ''' <summary>
        ''' Plain storage with no change notification, unlike Valeur and Ms.
        ''' </summary>
        Public Property ParametreNutriment As ParametresNutriment
            Get
                Return _ParametreNutriment
            End Get
            Set
                _ParametreNutriment = value
            End Set
        End Property


    End Class
End Namespace
