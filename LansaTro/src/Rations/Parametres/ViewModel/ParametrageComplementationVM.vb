' Exposes the supplement settings to a WPF panel as three lists of Reference entries and the
' selected code in each, backed by a ParametrageComplementation model that owns the values.
' Setting a code calls the matching Set method on the model, which rebuilds its lists; the lists
' are then republished here and change notifications are raised so the combos follow. The Valider
' button commits the model's values into its record and raises Changed, and AfficheParametres
' shows or hides the panel. The lists here stay empty until a refresh publishes them, so
' Initialiser followed by RafraichitPP fills the panel.
Imports System.Windows
Imports LansaTro.Rations.Parametres.Model

Namespace Rations.Parametres.ViewModel
Public Class ParametrageComplementationVM
    Inherits MyBaseViewModel

#Region "ATTRIBUTES"
    ' Events
    Public Event Changed()

    ' Model
    Private _model As ParametrageComplementation

    ' Commandes
    Private WithEvents _BoutonsVM As ValiderFermerButtonsView = New ValiderFermerButtonsView

    ' Affichage
    Private _AfficheParametres As Windows.Visibility = Visibility.Collapsed
#End Region

#Region "VIEWMODEL PROPRIETES"
    Public ReadOnly Property BoutonsVM As ValiderFermerButtonsView
        Get
            Return _BoutonsVM
        End Get
    End Property


    Public Property AfficheParametres As Windows.Visibility
        Get
            Return _AfficheParametres
        End Get
        Set(value As Windows.Visibility)
            _AfficheParametres = value
            Me.OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

#Region "COMBO PP"

    ''' <summary>
    ''' Each list holds the model's list object as published at the last refresh; assigning it
    ''' raises the notification the combo binds to.
    ''' </summary>
    Public Property ListePasProgression As List(Of Reference)
        Get
            Return _listePasProgression
        End Get
        Set(value As List(Of Reference))
            _listePasProgression = value
            Me.OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property
    Private _listePasProgression As List(Of Reference)

    Public Property CodePasProgression As Integer
        Get
            Return _model.CodePasProgression
        End Get
        Set(value As Integer)
            ' The model rebuilds its min and max lists for the new step. RafraichitListes then
            ' republishes all three lists and raises the code notifications, which this setter
            ' does not raise itself.
            If Not IsEquals(_model.CodePasProgression, value) Then
                _model.SetPasProgression(value)
                RafraichitListes()
            End If
        End Set
    End Property

#End Region

#Region "COMBO MIN"

    Public Property ListeMin As List(Of Reference)
        Get
            Return _listeMin
        End Get
        Set(value As List(Of Reference))
            _listeMin = value
            Me.OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property
    Private _listeMin As List(Of Reference)

#End Region

#Region "COMBO MAX"

    Public Property ListeMax As List(Of Reference)
        Get
            Return _listeMax
        End Get
        Set(value As List(Of Reference))
            _listeMax = value
            Me.OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property
    Private _listeMax As List(Of Reference)
#End Region

    Public Property CodeMinSelectionne As Integer
        Get
            Return _model.CodeMin
        End Get
        Set(value As Integer)
            If Not IsEquals(_model.CodeMin, value) Then
                ' Only the max list is republished, since its entries must lie above the new
                ' minimum.
                _model.SetMin(value)
                RafraichitListeMax()
                Me.OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
            End If
        End Set
    End Property

    Public Property CodeMaxSelectionne As Integer
        Get
            Return _model.CodeMax
        End Get
        Set(value As Integer)
            If Not IsEquals(_model.CodeMax, value) Then
                ' Only the min list is republished, since its entries are capped by the new
                ' maximum.
                _model.SetMax(value)
                RafraichitListeMin()
                Me.OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
            End If
        End Set
    End Property


    ''' <summary>
    ''' These working values are read by ParametrageComplementation.CopierInfo when another instance
    ''' copies these choices.
    ''' </summary>
    Public ReadOnly Property MaxSelectionne As Double
        Get
            Return _model.Max
        End Get
    End Property


    Public ReadOnly Property MinSelectionne As Double
        Get
            Return _model.Min
        End Get
    End Property


    Public ReadOnly Property PasSelectionne As Double
        Get
            Return _model.PasProgression
        End Get
    End Property

#End Region

    Public Sub New()
        _model = New ParametrageComplementation
    End Sub

#Region "FONCTIONS PUBLIQUES"

    Public Sub AfficherParametres()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        AfficheParametres = Visibility.Visible

        ' An empty property name is the WPF convention for refreshing every binding on the panel.
        OnPropertyChanged(String.Empty)
    End Sub

    Private Sub BoutonsVM_BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles _BoutonsVM.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Closing hides the panel without calling ValiderChangements, so the model's record keeps
        ' its last committed values while the working values still hold the edits.
        AfficheParametres = Visibility.Collapsed
    End Sub

    Private Sub BoutonsVM_BtnValiderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles _BoutonsVM.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The changes are committed before Changed is raised, so handlers find the record already
        ' updated.
        _model.ValiderChangements()

        RaiseEvent Changed()
        AfficheParametres = Visibility.Collapsed
    End Sub

    Friend Sub CopierInfo(paramVM As ParametrageComplementationVM, ByVal codeCalcul As Int32)
        _model.CopierInfo(paramVM, codeCalcul)
    End Sub

    Friend Sub Initialiser(ByVal code_calcul As Int32)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _model.Initialiser(code_calcul)
    End Sub

    Friend Sub RafraichitPP(ProductionPermise? As Double)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The model first rebuilds its lists for the new production, and then they are republished
        ' here.
        _model.RafraichiPP(ProductionPermise)
        RafraichitListes()
    End Sub

#End Region


    Friend Sub RafraichitListeMin()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Génération de la liste des min
        ListeMin = _model.ListeMin

        OnPropertyChanged("CodeMinSelectionne")
    End Sub

    Friend Sub RafraichitListeMax()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Génération de la liste des max
        ListeMax = _model.ListeMax

        OnPropertyChanged("CodeMaxSelectionne")
    End Sub

    Friend Sub RafraichitListes()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        RafraichitListeMax()
        RafraichitListeMin()

        ListePasProgression = _model.ListePasProgression

        ' Assigning the model's own codes goes through the setters, which act only when IsEquals
        ' reports a difference. The notifications after them make the combos reselect against the
        ' lists just assigned.
        CodePasProgression = _model.CodePasProgression
        CodeMinSelectionne = _model.CodeMin
        CodeMaxSelectionne = _model.CodeMax

        OnPropertyChanged("CodePasProgression")
        OnPropertyChanged("CodeMinSelectionne")
        OnPropertyChanged("CodeMaxSelectionne")
    End Sub

    Friend Function SauvegarderParametresComplementation(rationASauvegarder As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return _model.SauvegarderParametresComplementation(rationASauvegarder)

    End Function
End Class
End Namespace
