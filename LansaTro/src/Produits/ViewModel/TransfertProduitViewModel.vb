' Lets the user move products between a source and a destination location by wrapping a
' TransfertProduitController. The constructor creates the controller, takes its list of transfer
' options and preselects the REGIONAL-to-ELEVEUR option when one exists. Choosing an option makes
' the controller switch to it, and the product lists are then read directly from the controller.
' Selections made in the view are forwarded to the controller. The controller's list-changed
' events refresh the option's region chooser, raise property notifications and raise
' CouleursChanges.
Imports LansaTro.Produits.Model
Imports LansaTro.Produits.ViewModel
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System.Reflection
Namespace Produits.ViewModel
Public Class TransfertProduitViewModel
    Inherits MyBaseViewModel
    ''' <summary>
    ''' WithEvents is required for the Handles clauses below to receive the controller's
    ''' list-changed events.
    ''' </summary>
    Private WithEvents controller As TransfertProduitController
    Public Event CouleursChanges()

    Public Sub New(produitsSansOrigine As Boolean)
        controller = New TransfertProduitController(produitsSansOrigine)
        _listeOptions = controller.ChargerListeOptions()
        ' The first option going from REGIONAL to ELEVEUR is chosen. If none exists, OptionChoisi
        ' stays Nothing and the controller is never given an option here.
        For Each opt In _listeOptions
            If opt.Source = EnumsApplication.Location.REGIONAL And opt.Destination = EnumsApplication.Location.ELEVEUR Then
                ' Assigned through the property, not the field, so that controller.ChangerOption
                ' runs and the bindings are notified.
                OptionChoisi = opt
                Exit For
            End If
        Next
    End Sub

#Region "Proprietes"
    Private _listeOptions As List(Of TransfertOption)
    Public ReadOnly Property ListeOptions As List(Of TransfertOption)
        Get
            Return _listeOptions
        End Get
    End Property
    
    Private _optionChoisi As TransfertOption
    Public Property OptionChoisi As TransfertOption
        Get
            Return _optionChoisi
        End Get
        Set(value As TransfertOption)
            _optionChoisi = value
            ' The controller switches before the notifications below, so bindings that re-read the
            ' product lists get the new option's lists.
            controller.ChangerOption(_optionChoisi)
            OnPropertyChanged(MethodBase.GetCurrentMethod)
            OnPropertyChanged("ChoixRegionsViewModel")
            OnPropertyChanged("ListeProduitsSource")
            OnPropertyChanged("ListeProduitsDestination")
        End Set
    End Property

    ''' <summary>
    ''' Read live from the controller on every get. Nothing is cached here, so bindings update only
    ''' when this name is notified.
    ''' </summary>
    Public ReadOnly Property ListeProduitsSource As IList
        Get
            Return controller.ListeProduitsSource
        End Get
    End Property
    

    Public ReadOnly Property ListeProduitsDestination As IList
        Get
            Return controller.ListeProduitsDestination
        End Get
    End Property
    
    Public Property ListeProduitsSourceChoisi As IList 
        Get
            Return _listeProduitsSourceChoisi
        End Get
        Set(value As IList)
            ' Forwards to the controller only when IsEquals reports a different list, so repeating
            ' the same selection is not re-sent.
            If Not IsEquals(_listeProduitsSourceChoisi, value) Then
                _listeProduitsSourceChoisi = value
                controller.SetListeProduitsSourceChoisi(_listeProduitsSourceChoisi)
            End If
        End Set
    End Property
    
    Public Property ListeProduitsDestinationChoisi As IList 
        Get
            Return _listeProduitsDestinationChoisi
        End Get
        Set(value As IList)
            If Not IsEquals(_listeProduitsDestinationChoisi, value) Then
                _listeProduitsDestinationChoisi = value
                controller.SetListeProduitsDestinationChoisi(_listeProduitsDestinationChoisi)
            End If
        End Set
    End Property

#End Region

    Private _listeProduitsSourceChoisi As IList
    Private _listeProduitsDestinationChoisi As IList

#Region "Operations"

    Public Sub ChargerCouleurs()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        controller.MettreAJoursCouleurs()
    End Sub

    Friend Sub AddObjetsTransfere(listeProduitsATransferer As IList)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        controller.AddObjetsTransfere(listeProduitsATransferer)
    End Sub

    Friend Sub MettreAJourTableaux()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Reapplies the current option to the controller. Unlike the OptionChoisi setter, this
        ' raises no property notifications of its own.
        controller.ChangerOption(_optionChoisi)
    End Sub

    ''' <summary>
    ''' The default arguments (empty association, no nutrient list, onForce False) are passed
    ''' unchanged to the controller, which produces the result.
    ''' </summary>
    Public Function ChargerNutrimentsProduitSource(produit As Object, Optional association As String = "", Optional listeNutrimentsSource As IList = Nothing, Optional onForce As Boolean = False) As Object
        Return controller.ChargerNutrimentsProduitSource(produit, association, listeNutrimentsSource, onForce)
    End Function
    
    Public Function ChargerNutrimentsProduitDestination(produit As Object, Optional association As String = "", Optional listeNutrimentsSource As IList = Nothing, Optional onForce As Boolean = False) As Object
        Return controller.ChargerNutrimentsProduitDestination(produit, association, listeNutrimentsSource, onForce)
    End Function

    Public Function CopierValeursNutriments(source As Object, destination As Object) As IList
        Return controller.CopierValeursNutriments(source, destination)
    End Function

#End Region

    Private Sub controller_ListeProduitsSourceChanged() Handles controller.ListeProduitsSourceChanged
        ' Uses the controller's current option, not _optionChoisi, to refresh the region chooser.
        ' The handler then notifies the list, the option and its nested region paths, and finally
        ' raises CouleursChanges.
        Me.controller.OptionChoisi.ChoixRegionsViewModel.MettreAJour()
        OnPropertyChanged("ListeProduitsSource")
        OnPropertyChanged("OptionChoisi")
        OnPropertyChanged("OptionChoisi.RegionTransfert")
        OnPropertyChanged("OptionChoisi.RegionTransfert.RegionSource")
        OnPropertyChanged("OptionChoisi.RegionTransfert.RegionDestination")
        OnPropertyChanged("RegionSource")
        OnPropertyChanged("RegionDestination")
        RaiseEvent CouleursChanges()
    End Sub

    Private Sub controller_ListeProduitsDestinationChanged() Handles controller.ListeProduitsDestinationChanged
        ' Same sequence as the source handler, but for the destination list.
        Me.controller.OptionChoisi.ChoixRegionsViewModel.MettreAJour()
        OnPropertyChanged("ListeProduitsDestination")
        OnPropertyChanged("OptionChoisi")
        OnPropertyChanged("OptionChoisi.RegionTransfert")
        OnPropertyChanged("OptionChoisi.RegionTransfert.RegionSource")
        OnPropertyChanged("OptionChoisi.RegionTransfert.RegionDestination")
        OnPropertyChanged("RegionSource")
        OnPropertyChanged("RegionDestination")
        RaiseEvent CouleursChanges()
    End Sub

    Friend Sub SetElementsSelectionneSource(selectedItems As IList)
        ' Routed through the property so that an unchanged selection is not forwarded again.
        ListeProduitsSourceChoisi = selectedItems
    End Sub

    Friend Sub SetElementsSelectionneDestination(selectedItems As IList)
        ListeProduitsDestinationChoisi = selectedItems
    End Sub
End Class
End Namespace
