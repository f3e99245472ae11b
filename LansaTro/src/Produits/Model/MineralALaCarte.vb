' Holds the editable settings of a mineral sold à la carte, such as incorporation minimum and
' advice, dosage, decimal forcing and availability. The constructor supplies every value. Set
' methods can change most of them later, but BaseCDC and MineralUtilise have no setter and keep
' their constructed values. CopierDepuis pulls another instance's values through those same
' setters. EstIdentique compares the two objects field by field. Clone gives a copy that can be
' edited on its own; MineralProprietes uses it to keep its nested settings separate.
Imports LansaTro.Enumerations
Imports System.Reflection

Namespace Produits.Model
    Public Class MineralALaCarte
        Implements ICloneable


#Region "Attributes"
        Private _mineral_carte_mp As Boolean
        Private _contraint As Boolean
        ''' <summary>
        ''' Nothing means no forced decimal count is set.
        ''' </summary>
        Private _nb_decimales As Integer?

        ''' <summary>
        ''' Indique si le minéral utilise la base du CDC : c'est en rapport avec les produits "équivalents"
        ''' </summary>
        ''' <remarks></remarks>
        Private _baseCDC As Boolean

        '
#Region "Read only fields"
        Private _miniIncorporation As Single?
        Private _conseilIncorporation As String
#End Region

        Private _posologie As Single?

#End Region

#Region "Properties"
        Public ReadOnly Property Mineral_carte_mp As Boolean
            Get
                Return _mineral_carte_mp
            End Get
        End Property
        Public ReadOnly Property Contraint As Boolean
            Get
                Return _contraint
            End Get
        End Property
        ''' <summary>
        ''' Nombre décimales pour le forçage de l'affichage des quantités : Utilisation du minerl courant.
        ''' <para>Ce forçage est utilisé en Calcul et rapport, et pour l'affichage des lignes SEC des produits (et donc pas affiché pour des minéraux STANDARD.</para>
        ''' </summary>
        Public ReadOnly Property Nb_decimales As Integer?
            Get
                Return _nb_decimales
            End Get
        End Property

        Public ReadOnly Property BaseCDC As Boolean
            Get
                Return _baseCDC
            End Get
        End Property

#End Region

        '
        Public ReadOnly Property MiniIncorporation As Single?
            Get
                Return _miniIncorporation
            End Get
        End Property
        '
        Public ReadOnly Property ConseilIncorporation As String
            Get
                Return _conseilIncorporation
            End Get
        End Property
        '
        Public ReadOnly Property Posologie As Single?
            Get
                Return _posologie
            End Get
        End Property
        '
        Public ReadOnly Property Indisponible As Boolean
            Get
                Return _indisponible
            End Get
        End Property
        '
        Private _indisponible As Boolean

        '
        Private _mineralUtilise As Boolean
        ''' <summary>
        ''' Without an access modifier the property is Public. Its value comes only from the
        ''' constructor.
        ''' </summary>
        ReadOnly Property MineralUtilise As Boolean
            Get
                Return _mineralUtilise
            End Get
        End Property

#Region "Constructeur"
        '
        Public Sub New(miniIncorporation As Single?, conseilIncorporation As String, contraint As Boolean, mineral_carte_mp As Boolean, posologie As Single?, baseCDC As Boolean, _
                       nbDecimales As Integer?, indisponible As Boolean, mineralUtilise As Boolean)
            _miniIncorporation = miniIncorporation
            _conseilIncorporation = conseilIncorporation
            _contraint = contraint
            _mineral_carte_mp = mineral_carte_mp
            _posologie = posologie
            _baseCDC = baseCDC
            _nb_decimales = nbDecimales
            _indisponible = indisponible
            _mineralUtilise = mineralUtilise
        End Sub
#End Region


#Region "Méthodes publiques"
        '
        Public Sub SetMiniIncorporation(miniIncorporation As Single?)
            _miniIncorporation = miniIncorporation
        End Sub
        '
        Public Sub SetConseilIncorporation(conseilIncorporation As String)
            _conseilIncorporation = conseilIncorporation
        End Sub

        '
        Public Sub SetContraint(contraint As Boolean)
            _contraint = contraint
        End Sub
        '
        Public Sub SetUniquementOption(uniquementOption As Boolean)
            ' Writes the field exposed as Mineral_carte_mp, so "uniquement option" and
            ' Mineral_carte_mp are one value under two names. MineralProprietes reads it back
            ' through GetUniquementOption.
            _mineral_carte_mp = uniquementOption
        End Sub
        '
        Public Sub SetNbDecimales(nb_decimales As Integer?)
            _nb_decimales = nb_decimales
        End Sub
        '
        Public Sub SetIndisponible(indisponible As Boolean)
            _indisponible = indisponible
        End Sub
        '
        Public Sub SetPosologie(posologie As Single?)
            _posologie = posologie
        End Sub

        '
#End Region

#Region "Méthodes internes"
        '
        Friend Sub CopierDepuis(mineralALaCarte As MineralALaCarte)
            ' Copies through the public setters rather than directly into the fields. BaseCDC and
            ' MineralUtilise have no setters here, so they keep this instance's values. The
            ' argument must not be Nothing.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            SetMiniIncorporation(mineralALaCarte.MiniIncorporation)
            SetConseilIncorporation(mineralALaCarte.ConseilIncorporation)
            SetContraint(mineralALaCarte.Contraint)
            SetUniquementOption(mineralALaCarte.Mineral_carte_mp)
            SetPosologie(mineralALaCarte.Posologie)
            SetNbDecimales(mineralALaCarte.Nb_decimales)
            SetIndisponible(mineralALaCarte.Indisponible)
        End Sub

#End Region

        '
        ''' <summary>
        ''' Duplique le produit.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' The fields are value types or immutable strings, so the shallow copy can be changed
            ' through its setters without touching the original. MineralProprietes.Clone calls
            ' this to detach its nested instance.
            Clone = MemberwiseClone()
        End Function

#Region "Proprietes"
#End Region

        ''' <summary>
        ''' Compares in order and returns False at the first mismatch. A Nothing argument throws a
        ''' NullReferenceException on the first property read.
        ''' </summary>
        Friend Function EstIdentique(mineralALaCarte As MineralALaCarte) As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            If Not FunctionsApplication.IsEquals(_miniIncorporation, mineralALaCarte.MiniIncorporation) Then Return False
            If Not FunctionsApplication.IsEquals(_conseilIncorporation, mineralALaCarte.ConseilIncorporation) Then Return False
            If Not FunctionsApplication.IsEquals(_contraint, mineralALaCarte.Contraint) Then Return False
            If Not FunctionsApplication.IsEquals(_mineral_carte_mp, mineralALaCarte.Mineral_carte_mp) Then Return False
            If Not FunctionsApplication.IsEquals(_nb_decimales, mineralALaCarte.Nb_decimales) Then Return False
            If Not FunctionsApplication.IsEquals(_indisponible, mineralALaCarte.Indisponible) Then Return False
            If Not FunctionsApplication.IsEquals(_mineralUtilise, mineralALaCarte.MineralUtilise) Then Return False

            Return True
        End Function
    End Class
End Namespace
