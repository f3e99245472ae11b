' Groups a product's mineral data: its type, range, stacking product code, base, formula and
' recipe codes, objective and forage-type lists, and a nested MineralALaCarte holding the à la
' carte settings. Most Get and Set methods forward to that nested object. CopierDepuis,
' EstIdentique and Clone each go down into it, so copying, comparing and duplicating cover both
' levels. Valider applies one regional rule to the nested minimum incorporation.
Imports LansaTro.Enumerations
Imports LansaTro.GestionTraductions
Imports System.Reflection

Namespace Produits.Model
    Public Class MineralProprietes
        Implements ICloneable

#Region "Read/Write Fields"
        Private _typeMineral As TypeMineral
        Private _gammeMineral As ElementMondial
        '
        Private _mineralALaCarte As MineralALaCarte

        '
        Private _codeProduitEmpilement As String

        '
#Region "Read only fields"

        ''' <summary>
        ''' ReadOnly fields are set only by the constructor. MemberwiseClone carries them into
        ''' clones, and CopierDepuis never changes them.
        ''' </summary>
        Private ReadOnly _codeBase As Integer?
        Private ReadOnly _codeFormule As Integer?
        Private ReadOnly _codeRecette As Integer?

        ''' <summary>
        ''' The lists are held by reference. The constructor and the setters store the caller's list
        ''' as is, and Clone's MemberwiseClone leaves the copy using the same lists. An edit to a
        ''' list through one object therefore shows in the other.
        ''' </summary>
        Private _listeObjectifs As List(Of Integer)
        Private _listeTypeFourrages As List(Of Integer)
#End Region

#End Region

#Region "Properties"
        Public ReadOnly Property TypeMineral As TypeMineral
            Get
                Return _typeMineral
            End Get
        End Property

        ''' <summary>
        ''' Case Nothing matches the enum's default value, so an unset type counts as not a mineral.
        ''' Every other member counts as a mineral.
        ''' </summary>
        Public ReadOnly Property EstProduitMineral As Boolean
            Get
                Select Case _typeMineral
                    Case Nothing, TypeMineral.Aucun
                        Return False
                    Case Else
                        Return True
                End Select
            End Get
        End Property

        Public Property GammeMineral As ElementMondial
            Get
                Return _gammeMineral
            End Get
            Set
                ' The guard only skips a redundant assignment. No event is raised either way.
                If Not FunctionsApplication.IsEquals(_gammeMineral, value) Then _gammeMineral = value
            End Set
        End Property
        '
        Public ReadOnly Property MineralALaCarte As MineralALaCarte
            Get
                Return _mineralALaCarte
            End Get
        End Property
        '
        Public Property CodeProduitEmpilement() As String
            Get
                Return _codeProduitEmpilement
            End Get
            Set(ByVal Value As String)
                If Not FunctionsApplication.IsEquals(_codeProduitEmpilement, Value) Then _codeProduitEmpilement = Value
            End Set
        End Property
        '
        Public Sub SetMineralALaCarte(mineral As MineralALaCarte)
            ' Stores the given reference without copying it, so the caller's instance becomes
            ' shared with this object. Clone uses this to attach its own copy.
            _mineralALaCarte = mineral
        End Sub

        '
        '
        Public ReadOnly Property CodeBase As Integer?
            Get
                Return _codeBase
            End Get
        End Property
        '
        Public ReadOnly Property CodeFormule As Integer?
            Get
                Return _codeFormule
            End Get
        End Property
        '
        Public ReadOnly Property CodeRecette As Integer?
            Get
                Return _codeRecette
            End Get
        End Property
        '
        Public Property ListeObjectifs As List(Of Integer)
            Get
                Return _listeObjectifs
            End Get
            Set
                _listeObjectifs = value
            End Set
        End Property
        '
        Public Property ListeTypeFourrages As List(Of Integer)
            Get
                Return _listeTypeFourrages
            End Get
            Set
                _listeTypeFourrages = value
            End Set
        End Property
#End Region

#Region "Constructeur"
        ''' <summary>
        ''' Constructeur
        ''' </summary>
        Public Sub New(mineralOptimisation As Boolean, gammeMineral As ElementMondial, mineralALaCarte As MineralALaCarte, codeProduitEmpilement As String, _
                       codeBase As Integer?, codeFormule As Integer?, codeRecette As Integer?, _
                       listeTypesFourrage As List(Of Integer), listeObjectifs As List(Of Integer))

            ' The type is derived from a boolean by MineralService.RenvoieTypeMineral rather than
            ' passed in directly. SetTypeMineral can overwrite it later.
            _typeMineral = MineralService.RenvoieTypeMineral(mineralOptimisation)
            _gammeMineral = gammeMineral
            _mineralALaCarte = mineralALaCarte
            _codeProduitEmpilement = codeProduitEmpilement
            _codeBase = codeBase
            _codeFormule = codeFormule
            _codeRecette = codeRecette
            _listeObjectifs = listeObjectifs
            _listeTypeFourrages = listeTypesFourrage

        End Sub
#End Region

#Region "Méthodes internes"
        '
        Friend Function GetMiniIncorporation() As Single?
            ' This and every other forwarding accessor below reads _mineralALaCarte directly.
            ' Calling one while it is Nothing throws a NullReferenceException.
            Return _mineralALaCarte.MiniIncorporation
        End Function
        '
        Public Sub SetMiniIncorporation(miniIncorporation As Single?)
            _mineralALaCarte.SetMiniIncorporation(miniIncorporation)
        End Sub
        '
        Public Sub SetConseilIncorporation(conseilIncorporation As String)
            _mineralALaCarte.SetConseilIncorporation(conseilIncorporation)
        End Sub
        '
        Friend Function GetContraint() As Boolean
            Return _mineralALaCarte.Contraint
        End Function
        '
        Friend Sub SetContraint(contraint As Boolean)
            _mineralALaCarte.SetContraint(contraint)
        End Sub
        '
        Friend Function GetUniquementOption() As Boolean
            Return _mineralALaCarte.Mineral_carte_mp
        End Function
        '
        Friend Sub SetUniquementOption(uniquementOption As Boolean)
            _mineralALaCarte.SetUniquementOption(uniquementOption)
        End Sub
        '
        Friend Sub SetNbDecimales(nb_decimales As Integer?)
            _mineralALaCarte.SetNbDecimales(nb_decimales)
        End Sub
        '
        Friend Sub SetTypeMineral(type As TypeMineral)
            _typeMineral = type
        End Sub
        '
        Friend Function GetIndisponible() As Boolean
            Return _mineralALaCarte.Indisponible
        End Function
        '
        Friend Sub SetIndisponible(indisponible As Boolean)
            _mineralALaCarte.SetIndisponible(indisponible)
        End Sub
        Friend Function GetNbDecimales() As Integer?
            Return _mineralALaCarte.Nb_decimales
        End Function
        '
        Friend Function GetPosologie() As Single?
            Return _mineralALaCarte.Posologie
        End Function
        '
        Friend Sub SetPosologie(posologie As Single?)
            _mineralALaCarte.SetPosologie(posologie)
        End Sub
        '
        Friend Function GetMineralUtilise() As Boolean
            Return _mineralALaCarte.MineralUtilise
        End Function
        '
        Friend Function GetConseilIncorporation() As String
            Return _mineralALaCarte.ConseilIncorporation
        End Function

        '
        Friend Sub CopierDepuis(mineralProprietes As MineralProprietes)
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            ' Copies the type, range and stacking code, then copies the nested settings into the
            ' existing MineralALaCarte rather than taking the source's reference, so the two
            ' products stay separate. The ReadOnly codes and the two lists keep this instance's
            ' values.
            SetTypeMineral(mineralProprietes.TypeMineral)

            Me.GammeMineral = mineralProprietes.GammeMineral
            Me.CodeProduitEmpilement = mineralProprietes.CodeProduitEmpilement

            '
            _mineralALaCarte.CopierDepuis(mineralProprietes.MineralALaCarte)
        End Sub

        ''' <summary>
        ''' Valide que le produit est cohérent avec les règles métier actuelles.
        ''' </summary>
        ''' <returns>Un code réponse indiquant si la validation s'est bien passée ou s'il y a eu un problème si la validation se passe mal.</returns>
        Friend Function Valider(location As EnumsApplication.Location) As Reponse
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            '
            If location = EnumsApplication.Location.REGIONAL Then
                ' Only a REGIONAL location checks anything. There, an à la carte mineral without a
                ' minimum incorporation returns ErreurMiniIncorporationASaisir. For example,
                ' NATIONAL with MiniIncorporation Nothing still returns Ok.
                If Me.TypeMineral = TypeMineral.MineralALaCarte Then
                    If IsNothing(_mineralALaCarte.MiniIncorporation) Then
                        Return Reponse.ErreurMiniIncorporationASaisir
                    End If
                End If
            End If

            Return Reponse.Ok
        End Function

        Friend Function EstIdentique(mineralProprietes As MineralProprietes) As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            ' Checks in order and stops at the first mismatch. The nested settings are compared by
            ' MineralALaCarte.EstIdentique, which throws if this object's nested instance is
            ' Nothing. The lists are compared by FunctionsApplication.IsListesEquals.
            If Not FunctionsApplication.IsEquals(_typeMineral, mineralProprietes.TypeMineral) Then Return False
            If Not FunctionsApplication.IsEquals(_gammeMineral, mineralProprietes.GammeMineral) Then Return False
            If Not _mineralALaCarte.EstIdentique(mineralProprietes.MineralALaCarte) Then Return False
            If Not FunctionsApplication.IsEquals(_codeProduitEmpilement, mineralProprietes.CodeProduitEmpilement) Then Return False
            If Not FunctionsApplication.IsEquals(_codeBase, mineralProprietes.CodeBase) Then Return False
            If Not FunctionsApplication.IsEquals(_codeFormule, mineralProprietes.CodeFormule) Then Return False
            If Not FunctionsApplication.IsEquals(_codeRecette, mineralProprietes.CodeRecette) Then Return False

            If Not FunctionsApplication.IsListesEquals(_listeObjectifs, mineralProprietes.ListeObjectifs) Then Return False
            If Not FunctionsApplication.IsListesEquals(_listeTypeFourrages, mineralProprietes.ListeTypeFourrages) Then Return False


            Return True
        End Function

#End Region

#Region "ICloneable Membres"

        '
        ''' <summary>
        ''' Duplique le produit minéral.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' MemberwiseClone alone would leave both objects pointing at one MineralALaCarte, so a
            ' setter called on the copy would change the original. The nested object is therefore
            ' replaced by its own clone. The objective and forage lists are not replaced and stay
            ' shared.
            Dim mineralProprietes As MineralProprietes = DirectCast(MemberwiseClone(), MineralProprietes)

            mineralProprietes.SetMineralALaCarte(DirectCast(Me.MineralALaCarte.Clone(), MineralALaCarte))

            Clone = mineralProprietes
        End Function

#End Region
    End Class
End Namespace
