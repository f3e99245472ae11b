' Exposes the mineral settings of a product to a WPF view. It reads and writes through a
' MineralProprietes object and shows read-only creation and modification dates from a DateProduit.
' Every setter updates the model, raises a property-change notification and then the
' ProduitChanged event, so the owner hears about each edit in the same order. Visibility
' properties draw on three sources: the controller's Location and TypeMineral, the category code
' pushed in through SetCodeCategorie, and the model's Posologie. Rafraichit lets the owner ask the
' view to re-read its bindings after the model has changed elsewhere.
Option Explicit On
Imports System.ComponentModel

Imports System.Windows.Controls

Imports LansaTro.Produits.Model
Imports LansaTro.Produits.Repository
Imports EnumsApplication
Namespace Produits.ViewModel
Public Class ParamMineralViewModel
    Inherits MyBaseViewModel


#Region "Evenements"

    ''' <summary>
    ''' Raised at the end of each setter, after the change notification, so a handler always sees
    ''' the model already updated.
    ''' </summary>
    Public Event ProduitChanged()

#End Region

#Region "Membres privés"

    Private ReadOnly _mineral As MineralProprietes
    Private ReadOnly _dates As DateProduit
    ''' <summary>
    ''' Nullable; Nothing means no category is known yet and keeps Affiche collapsed.
    ''' </summary>
    Private _codeCategorie As Integer?
    ''' <summary>
    ''' Supplies Location and TypeMineral to the visibility properties; only the constructor assigns
    ''' it.
    ''' </summary>
    Private _produitController As ProduitController

#End Region

#Region "Constructeurs"

    Public Sub New(mineral As MineralProprietes, dates As DateProduit, codeCategorie As Integer?, controller As ProduitController)
        _mineral = mineral
        _dates = dates
        _codeCategorie = codeCategorie
        _produitController = controller
    End Sub

#End Region

#Region "Membres publics"

    ''' <summary>
    ''' Affiche depends only on this code, so it is the one property notified here.
    ''' </summary>
    Public Sub SetCodeCategorie(code As Integer?)
        _codeCategorie = code
        OnPropertyChanged("Affiche")
    End Sub

    Friend Sub Rafraichit()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Called with no property name, unlike every other notification here, so which bindings
        ' refresh is left to the base class.
        OnPropertyChanged()
    End Sub

#End Region

#Region "Propriétés"

    Public Property CodeProduitEmpilement() As String
        Get
            Return _mineral.CodeProduitEmpilement
        End Get
        Set(ByVal value As String)
            _mineral.CodeProduitEmpilement = value
            ' The notification is keyed from the running accessor's reflection info rather than a
            ' literal property name.
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property


    ''' <summary>
    ''' MineralALaCarte, Evremex and EmpilementOptions share one TypeMineral value, so at most
    ''' one reads True. Setting one True replaces the others. Setting any of them False resets the
    ''' type to MineralProduit, even when another of the three was the current type.
    ''' </summary>
    Public Property MineralALaCarte As Boolean
        Get
            Return (_mineral.TypeMineral = TypeMineral.MineralALaCarte)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _mineral.SetTypeMineral(TypeMineral.MineralALaCarte)
            Else
                _mineral.SetTypeMineral(TypeMineral.MineralProduit)
            End If
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    ''' <summary>
    ''' Visible only when the controller's Location is REGIONAL; every other location collapses it.
    ''' </summary>
    Public ReadOnly Property ElementsRegionauxVisibility() As Windows.Visibility
        Get
            If _produitController.Location = Location.REGIONAL Then
                Return Windows.Visibility.Visible
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property




    Public Property Evremex As Boolean
        Get
            Return (_mineral.TypeMineral = TypeMineral.Evremex)
        End Get
        Set(ByVal value As Boolean)
            If value Then

                _mineral.SetTypeMineral(TypeMineral.Evremex)
            Else

                _mineral.SetTypeMineral(TypeMineral.MineralProduit)
            End If
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public Property EmpilementOptions As Boolean
        Get
            Return (_mineral.TypeMineral = TypeMineral.EmpilementOptions)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _mineral.SetTypeMineral(TypeMineral.EmpilementOptions)
            Else
                _mineral.SetTypeMineral(TypeMineral.MineralProduit)
            End If
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public Property Indisponible() As Boolean
        Get
            Return _mineral.GetIndisponible()
        End Get
        Set(ByVal value As Boolean)
            _mineral.SetIndisponible((value))
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property
    Public Property UniquementOption() As Boolean
        Get
            Return _mineral.GetUniquementOption()
        End Get
        Set(ByVal value As Boolean)
            _mineral.SetUniquementOption((value))
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public Property Contraint() As Boolean
        Get
            Return _mineral.GetContraint()
        End Get
        Set(ByVal value As Boolean)
            _mineral.SetContraint((value))
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    ''' <summary>
    ''' Nothing is passed to the model unchanged, so the decimal count can be cleared as well as
    ''' set.
    ''' </summary>
    Public Property NbDecimales() As Integer?
        Get
            Return _mineral.GetNbDecimales()
        End Get
        Set(ByVal value As Integer?)
            _mineral.SetNbDecimales(value)
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    ''' <summary>
    ''' No setter in this class changes it, so no setter notifies AfficheMineralCalcule either.
    ''' </summary>
    Public ReadOnly Property Posologie() As Single?
        Get
            Return _mineral.GetPosologie()
        End Get
    End Property


    Public ReadOnly Property DateCreation() As DateTime?
        Get
            Return _dates.DateCreation
        End Get
    End Property

    ''' <summary>
    ''' Nothing is passed to the model as is, clearing the minimum incorporation.
    ''' </summary>
    Public Property Mini_incorporation() As Single?
        Get
            Return _mineral.GetMiniIncorporation()
        End Get
        Set(ByVal value As Single?)
            _mineral.SetMiniIncorporation(value)
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public ReadOnly Property DateModification() As DateTime?
        Get
            Return _dates.DateModification
        End Get
    End Property


    ''' <summary>
    ''' Visible only when Posologie has a value greater than zero: 2.5 shows it, while Nothing, 0 or
    ''' a negative value collapse it. GetPosologie is called once for the null test and again for
    ''' the comparison.
    ''' </summary>
    Public ReadOnly Property AfficheMineralCalcule() As Windows.Visibility
        Get
            If Not (IsNothing(Posologie)) Then
                If (Posologie > 0) Then
                    Return Windows.Visibility.Visible
                End If
            End If

            Return Windows.Visibility.Collapsed
        End Get
    End Property


    ''' <summary>
    ''' AfficheEmpilement, AfficheMAC and AfficheEvremex test the controller's TypeMineral, not the
    ''' _mineral value written by the three Boolean setters above, and those setters notify none of
    ''' them. Outside REGIONAL all three stay collapsed whatever the type.
    ''' </summary>
    Public ReadOnly Property AfficheEmpilement() As Windows.Visibility
        Get
            If _produitController.Location <> EnumsApplication.Location.REGIONAL Then
                Return Windows.Visibility.Collapsed
            End If

            If _produitController.TypeMineral = TypeMineral.EmpilementOptions Then
                Return Windows.Visibility.Visible
            End If

            Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property AfficheMAC() As Windows.Visibility
        Get
            If _produitController.Location <> EnumsApplication.Location.REGIONAL Then
                Return Windows.Visibility.Collapsed
            End If

            If _produitController.TypeMineral = TypeMineral.MineralALaCarte Then
                Return Windows.Visibility.Visible
            End If

            Return Windows.Visibility.Collapsed
        End Get
    End Property


    Public ReadOnly Property AfficheEvremex() As Windows.Visibility
        Get
            If _produitController.Location <> EnumsApplication.Location.REGIONAL Then
                Return Windows.Visibility.Collapsed
            End If

            If _produitController.TypeMineral = TypeMineral.Evremex Then
                Return Windows.Visibility.Visible
            End If

            Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Visible only when the category code is exactly 8: Nothing or 5 collapse it. The double
    ''' negation works as an equality test.
    ''' </summary>
    Public ReadOnly Property Affiche() As Windows.Visibility
        Get
            If Not (IsNothing(_codeCategorie)) Then
                If Not (_codeCategorie <> 8) Then

                    Return System.Windows.Visibility.Visible
                End If
            End If

            Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property MineralUtilise() As Boolean
        Get
            Return _mineral.GetMineralUtilise()
        End Get
    End Property


    ''' <summary>
    ''' Translated on each read, so the label follows the translation in effect at that moment.
    ''' </summary>
    Public ReadOnly Property UnitePosologie() As String
        Get

            Return GestionTraduction.Traduire("g/animal/j")
        End Get
    End Property

#End Region


End Class

End Namespace
