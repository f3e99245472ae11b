' Coordinates the transfer of products between two locations, picked from a fixed list of source
' and destination pairs. Choosing an option creates a view model for each side, loads the source
' and destination product lists, raises an event for each list, and then recolors both lists
' against each other. Region changes on the shared RegionTransfert object, and selection changes,
' rerun only the part they affect. Products queued for transfer are tracked by code on the chosen
' option. The nutrient loading and copying methods only delegate to the view models, so
' ChangerOption must run before them.
Imports LansaTro.Produits.database

Namespace Produits.Model

    Public Class TransfertProduitController

        ''' <summary>
        ''' Set only by the two load methods, one per side. A new view model is created each time
        ''' the option, or the region on that side, changes.
        ''' </summary>
        Private ViewModelSource As ProduitCommunViewModel
        Private ViewModelDestination As ProduitCommunViewModel

        ''' <summary>
        ''' Raised after every reload, including when the list was set to Nothing because no region
        ''' has been chosen yet.
        ''' </summary>
        Public Event ListeProduitsSourceChanged()
        Public Event ListeProduitsDestinationChanged()
        Public Event CouleursChanges()

        Private _source As EnumsApplication.Location
        Private _destination As EnumsApplication.Location
        ''' <summary>
        ''' Passed to every option built by ChargerListeOptions. Only the constructor sets it, so it
        ''' is fixed for the controller's lifetime.
        ''' </summary>
        Private _produitsSansOrigine As Boolean

        Public ReadOnly Property Source As EnumsApplication.Location
            Get
                Return _source
            End Get
        End Property

        Public ReadOnly Property Destination As EnumsApplication.Location
            Get
                Return _destination
            End Get
        End Property

        Public ReadOnly Property ProduitsSansOrigine As Boolean
            Get
                Return _produitsSansOrigine
            End Get
        End Property

        Public Sub New(ByVal produitsSansOrigine As Boolean)
            _produitsSansOrigine = produitsSansOrigine
            ' Created once and shared: the same instance goes to the regional-to-regional option,
            ' so region changes made through that option raise the events handled below.
            _regionTransfert = New RegionTransfert
        End Sub


        ''' <summary>
        ''' WithEvents lets the Handles clauses below subscribe to this object's region change
        ''' events.
        ''' </summary>
        WithEvents _regionTransfert As RegionTransfert

        Public ReadOnly Property RegionTransfert As RegionTransfert
            Get
                Return _regionTransfert
            End Get
        End Property

        Private _optionChoisi As TransfertOption

        Public ReadOnly Property OptionChoisi As TransfertOption
            Get
                Return _optionChoisi
            End Get
        End Property

        ''' <summary>
        ''' Builds a fresh list of eight options on each call. Only REGIONAL to REGIONAL receives
        ''' the shared RegionTransfert; the others pass Nothing, and the load methods branch on
        ''' that.
        ''' </summary>
        Friend Function ChargerListeOptions() As Collections.Generic.List(Of TransfertOption)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Return New Collections.Generic.List(Of TransfertOption) From {
                New TransfertOption(EnumsApplication.Location.NATIONAL, EnumsApplication.Location.REGIONAL, _produitsSansOrigine, Nothing),
                New TransfertOption(EnumsApplication.Location.REGIONAL, EnumsApplication.Location.ELEVEUR, _produitsSansOrigine, Nothing),
                New TransfertOption(EnumsApplication.Location.ELEVEUR, EnumsApplication.Location.REGIONAL, _produitsSansOrigine, Nothing),
                New TransfertOption(EnumsApplication.Location.NATIONAL, EnumsApplication.Location.ELEVEUR, _produitsSansOrigine, Nothing),
                New TransfertOption(EnumsApplication.Location.MONDIAL, EnumsApplication.Location.NATIONAL, _produitsSansOrigine, Nothing),
                New TransfertOption(EnumsApplication.Location.NATIONAL, EnumsApplication.Location.MONDIAL, _produitsSansOrigine, Nothing),
                New TransfertOption(EnumsApplication.Location.REGIONAL, EnumsApplication.Location.NATIONAL, _produitsSansOrigine, Nothing),
                New TransfertOption(EnumsApplication.Location.REGIONAL, EnumsApplication.Location.REGIONAL, _produitsSansOrigine, Me.RegionTransfert)}


        End Function

        ''' <summary>
        ''' Order matters. Each side's location is stored before its list is loaded, because the
        ''' loader picks the view model from Source or Destination. Colors come last, because
        ''' coloring the source needs the destination list. For example, NATIONAL to ELEVEUR loads
        ''' the source with ProduitNationalViewModel and the destination with ProduitViewModel.
        ''' </summary>
        Friend Sub ChangerOption(ByVal optionChoisi As TransfertOption)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _optionChoisi = optionChoisi
            _source = optionChoisi.Source
            ChargerListeProduitsSource()
            _destination = optionChoisi.Destination
            ChargerListeProduitsDestination()
            MettreAJoursCouleurs()
        End Sub


        ''' <summary>
        ''' Loading and recoloring replace this list rather than edit it. It is Nothing while the
        ''' chosen option needs a region that has not been picked.
        ''' </summary>
        Private _listeProduitsSource As System.Collections.IList

        Public ReadOnly Property ListeProduitsSource As System.Collections.IList
            Get
                Return _listeProduitsSource
            End Get
        End Property

        Private _listeProduitsDestination As System.Collections.IList

        Public ReadOnly Property ListeProduitsDestination As System.Collections.IList
            Get
                Return _listeProduitsDestination
            End Get
        End Property

        ''' <summary>
        ''' The selection as handed in by the caller; it is used only to color the destination list.
        ''' </summary>
        Private _listeProduitsSourceChoisi As System.Collections.IList

        Public ReadOnly Property ListeProduitsSourceChoisi As System.Collections.IList
            Get
                Return _listeProduitsSourceChoisi
            End Get

        End Property

        Private _listeProduitsDestinationChoisi As System.Collections.IList
        Public ReadOnly Property ListeProduitsDestinationChoisi As System.Collections.IList
            Get
                Return _listeProduitsDestinationChoisi
            End Get

        End Property


        Private Sub ChargerListeProduitsSource()

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            ViewModelSource = RenvoieViewModel(Me.Source)

            ' A non-Nothing RegionTransfert marks the regional-to-regional option. Until a source
            ' region is picked, the source list stays Nothing.
            If Not IsNothing(_optionChoisi.RegionTransfert) Then
                If IsNothing(_optionChoisi.RegionTransfert.RegionSource) Then
                    _listeProduitsSource = Nothing
                Else
                    'Attention : si le produit source est régional, on doit charger les produits qui vont bien
                    ' Les produits régionaux ne sont qu'un ensemble de produits nationaux associés à une région
                    ' L'idée est donc de surcharger le comportement pour charger des produits nationaux 
                    _listeProduitsSource = ViewModelSource.ChargerListeProduitsTransfert(_optionChoisi.ListeProduitsTransfere, _optionChoisi.RegionTransfert.RegionSource.Code_region, False)
                End If
            Else
                ' Other options pass 0 for the region. In both branches the codes already in
                ' ListeProduitsTransfere go to the view model.
                _listeProduitsSource = ViewModelSource.ChargerListeProduitsTransfert(_optionChoisi.ListeProduitsTransfere, 0, False)
            End If
            RaiseEvent ListeProduitsSourceChanged()
        End Sub

        Private Sub ChargerListeProduitsDestination()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            ViewModelDestination = RenvoieViewModel(Me.Destination)

            If Not IsNothing(_optionChoisi.RegionTransfert) Then
                If IsNothing(_optionChoisi.RegionTransfert.RegionDestination) Then
                    _listeProduitsDestination = Nothing
                Else
                    ' Unlike the source side, the destination is loaded with ChargerListeProduits
                    ' and Nothing in place of the transfer list.
                    _listeProduitsDestination = ViewModelDestination.ChargerListeProduits(Nothing, _optionChoisi.RegionTransfert.RegionDestination.Code_region, False)
                End If
            Else
                _listeProduitsDestination = ViewModelDestination.ChargerListeProduits(Nothing, 0, False)
            End If
            RaiseEvent ListeProduitsDestinationChanged()

        End Sub

        ''' <summary>
        ''' Returns a new view model for the location on every call. ELEVEUR and any unlisted value
        ''' both give ProduitViewModel.
        ''' </summary>
        Private Function RenvoieViewModel(ByVal location As EnumsApplication.Location) As ProduitCommunViewModel
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Select Case location
                Case EnumsApplication.Location.ELEVEUR : Return New ProduitViewModel()
                Case EnumsApplication.Location.REGIONAL : Return New ProduitRegionalViewModel
                Case EnumsApplication.Location.NATIONAL : Return New ProduitNationalViewModel
                Case EnumsApplication.Location.MONDIAL : Return New ProduitMondialViewModel
                Case Else : Return New ProduitViewModel()
            End Select

        End Function

        ''' <summary>
        ''' Reloads only the destination side and then recolors. It assumes ChangerOption has
        ''' already set _optionChoisi, because that option's header is refreshed first.
        ''' </summary>
        Private Sub _regionTransfert_RegionDestinationChanged() Handles _regionTransfert.RegionDestinationChanged
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _optionChoisi.MettreAJoursEntete()
            ChargerListeProduitsDestination()
            MettreAJoursCouleurs()
        End Sub

        ''' <summary>
        ''' Mirror of the handler above for the source side. The destination list is kept as it is
        ''' and only recolored against the new source list.
        ''' </summary>
        Private Sub _regionTransfert_RegionSourceChanged() Handles _regionTransfert.RegionSourceChanged
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _optionChoisi.MettreAJoursEntete()
            ChargerListeProduitsSource()
            MettreAJoursCouleurs()
        End Sub

        ''' <summary>
        ''' The destination colors depend on the source selection, so storing a new selection
        ''' triggers a full recolor.
        ''' </summary>
        Friend Sub SetListeProduitsSourceChoisi(ByVal value As System.Collections.IList)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            _listeProduitsSourceChoisi = value
            MettreAJoursCouleurs()
        End Sub

        Friend Sub SetListeProduitsDestinationChoisi(ByVal value As System.Collections.IList)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            _listeProduitsDestinationChoisi = value
            MettreAJoursCouleurs()
        End Sub

        ''' <summary>
        ''' Skips any side whose list is Nothing. The source is colored against the whole
        ''' destination list, while the destination is colored against only the selected source
        ''' items and the source location. Each list is then replaced by what its view model
        ''' returns.
        ''' </summary>
        Friend Sub MettreAJoursCouleurs()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            If Not IsNothing(_listeProduitsSource) Then
                _listeProduitsSource = ViewModelSource.ChargerCouleurSource(_listeProduitsSource, _listeProduitsDestination)
            End If
            If Not IsNothing(_listeProduitsDestination) Then
                _listeProduitsDestination = ViewModelDestination.ChargerCouleurProduitsDestination(_listeProduitsSourceChoisi, _listeProduitsDestination, Me.Source)
            End If

        End Sub

        ''' <summary>
        ''' Records product codes on the chosen option and skips codes already present: adding codes
        ''' 5 and 7, then 7 and 9, leaves 5, 7 and 9. Each item must be a ProduitCommun, or the
        ''' loop's cast throws; a Nothing list is ignored. No list is reloaded here.
        ''' </summary>
        Friend Sub AddObjetsTransfere(ByVal listeProduitsATransferer As IList)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            If Not IsNothing(listeProduitsATransferer) Then
                For Each produitATransferer As LansaTro.ProduitCommun In listeProduitsATransferer
                    If Not _optionChoisi.ListeProduitsTransfere.Contains(produitATransferer.Code) Then _optionChoisi.ListeProduitsTransfere.Add(produitATransferer.Code)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Delegates to the source view model with the arguments unchanged, so ChangerOption must
        ''' have run first.
        ''' </summary>
        Public Function ChargerNutrimentsProduitSource(ByVal produit As Object, Optional ByVal association As String = "",
                                                    Optional ByVal listeNutrimentsSource As IList = Nothing, Optional ByVal onForce As Boolean = False) As Object

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Return ViewModelSource.ChargerNutrimentsProduit(produit, association, listeNutrimentsSource, onForce)

        End Function

        ''' <summary>
        ''' Same as the source version, but sent through the destination side's view model.
        ''' </summary>
        Public Function ChargerNutrimentsProduitDestination(ByVal produit As Object, Optional ByVal association As String = "",
                                                    Optional ByVal listeNutrimentsSource As IList = Nothing, Optional ByVal onForce As Boolean = False) As Object

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Return ViewModelDestination.ChargerNutrimentsProduit(produit, association, listeNutrimentsSource, onForce)

        End Function

        ''' <summary>
        ''' Copying always goes through the source side's view model, whatever the destination
        ''' location is.
        ''' </summary>
        Public Function CopierValeursNutriments(ByVal source As Object, ByVal destination As Object) As System.Collections.IList
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Return ViewModelSource.CopierValeursNutriments(source, destination)

        End Function

    End Class

End Namespace
