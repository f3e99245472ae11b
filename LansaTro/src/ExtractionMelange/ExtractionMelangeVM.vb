' View model for extracting a blend from a ration, bound to a view through change notifications.
' The constructor builds the model from the source ration, then copies its categories and products
' into bindable lists and pulls nutrients and prices from it. Adding each product raises
' CollectionChanged, which subscribes SelectionChanged to that product's EtatChanged. A selection
' change then recomputes TousSelectionnes and refreshes nutrients and prices. Setting
' TousSelectionnes pushes the value to every product under ChangementEtatFlag, so the refresh
' happens once at the end. Validation and printing first push Nom to the model.
Imports System.Collections.ObjectModel

Namespace ExtractionMelangeVue
    Public Class ExtractionMelangeVM
        Inherits BaseModeleParametrage

        Private _model As ExtractionMelangeModel

        ''' <summary>
        ''' WithEvents lets _listeProduits_CollectionChanged follow whichever collection is assigned
        ''' here; products already inside an assigned collection get no EtatChanged handler, only
        ''' those added afterwards.
        ''' </summary>
        Private WithEvents _listeProduits As ObservableCollection(Of ProduitCalcul)
        Private _listeCategories As List(Of Categorie)

        Public Property ListeProduits As ObservableCollection(Of ProduitCalcul)
            Get
                Return Me._listeProduits
            End Get
            Set(ByVal value As ObservableCollection(Of ProduitCalcul))
                Me._listeProduits = value
                OnPropertyChanged("ListeProduits")
            End Set
        End Property

        Public Property ListeCategories As List(Of Categorie)
            Get
                Return Me._listeCategories
            End Get
            Set(ByVal value As List(Of Categorie))
                Me._listeCategories = value
                OnPropertyChanged("ListeCategories")
            End Set
        End Property

        Private _codeCategorieChoisi As Integer? = Nothing

        Public Property CodeCategorieChoisi As Integer?
            Get
                Return Me._codeCategorieChoisi
            End Get
            Set(ByVal value As Integer?)
                ' Only a value that differs according to FunctionsApplication.IsEquals reaches the
                ' model's SetCategorie and raises the notification.
                If Not FunctionsApplication.IsEquals(Me._codeCategorieChoisi, value) Then
                    Me._codeCategorieChoisi = value
                    Me._model.SetCategorie(Me._codeCategorieChoisi)
                    OnPropertyChanged("CodeCategorieChoisi")
                End If
            End Set
        End Property

        Private _listeNutriments As List(Of NutrimentCalcul)
        Private _nom As String

        Public Property ListeNutriments As List(Of NutrimentCalcul)
            Get
                Return Me._listeNutriments
            End Get
            Set(ByVal value As List(Of NutrimentCalcul))
                Me._listeNutriments = value
                OnPropertyChanged("ListeNutriments")
            End Set
        End Property

        Public Property Nom As String
            Get
                Return Me._nom
            End Get
            Set(ByVal value As String)
                Me._nom = value
                OnPropertyChanged("Nom")
            End Set
        End Property

        ''' <summary>
        ''' Auto-property used as the store behind PrixMS; assigning it directly raises no change
        ''' notification.
        ''' </summary>
        Public Property _prixMS As String

        Public Property PrixMS As String
            Get
                Return Me._prixMS
            End Get
            Set(ByVal value As String)
                Me._prixMS = value
                OnPropertyChanged("PrixMS")
            End Set
        End Property

        ''' <summary>
        ''' Auto-property used as the store behind PrixMB; assigning it directly raises no change
        ''' notification.
        ''' </summary>
        Public Property _prixMB As String

        Public Property PrixMB As String
            Get
                Return Me._prixMB
            End Get
            Set(ByVal value As String)
                Me._prixMB = value
                OnPropertyChanged("PrixMB")
            End Set
        End Property

        ''' <summary>
        ''' Starts True and is recomputed only by SelectionChanged after a product's state changes,
        ''' or set through TousSelectionnes.
        ''' </summary>
        Private _tousSelectionnes As Boolean = True
        ''' <summary>
        ''' While ChangementEnCours, SelectionChanged ignores product events so that a bulk
        ''' selection does not refresh once per product.
        ''' </summary>
        Private _changementEtatFlag As ChangementEtatFlag = ChangementEtatFlag.PasDeChangement

        Public Property TousSelectionnes As Boolean
            Get
                Return Me._tousSelectionnes
            End Get
            Set(ByVal value As Boolean)
                Me._tousSelectionnes = value
                OnPropertyChanged("TousSelectionnes")
                ' Any assignment, even of the current value, reapplies it to every product and
                ' refreshes nutrients and prices.
                SelectionnerTousProduits()
            End Set
        End Property

        Sub New(rationSource As Ration)
            MyBase.New()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Me._model = New ExtractionMelangeModel(rationSource)
            ' Runs after the model exists, since it reads the model's lists.
            ChargerListes()
        End Sub

        Private Sub ChargerListes()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Me.ListeCategories = Me._model.ListeCategories
            ' Filling an empty collection item by item raises CollectionChanged for each add,
            ' which is what wires EtatChanged on every product.
            Me.ListeProduits = New ObservableCollection(Of ProduitCalcul)
            For Each item In Me._model.ListeProduits
                Me.ListeProduits.Add(item)
            Next
            RafraichitListeNutriments()
        End Sub

        Friend Sub RafraichitListeNutriments()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' The model recomputes first, so the nutrients and both prices read next reflect the
            ' current selection.
            Me._model.ChargerListeNutriments()
            Me.ListeNutriments = Me._model.ListeNutriments
            Me.PrixMB = Me._model.GetPrixMB()
            Me.PrixMS = Me._model.GetPrixMS()
        End Sub

        Friend Sub ValiderProduit()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Nom edited in the view lives only here until pushed to the model just before
            ' validating.
            Me._model.SetNom(Me.Nom)
            Me._model.ValiderProduit()
        End Sub

        Friend Sub ImprimerProduitMelange()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Me._model.SetNom(Me.Nom)
            Me._model.ImprimerProduitMelange()
        End Sub

        Private Sub SelectionnerTousProduits()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' The flag is set before the loop and cleared after it, so RafraichitListeNutriments
            ' runs once below rather than from each product's event.
            SetChangementEtatFlag(ChangementEtatFlag.ChangementEnCours)
            For Each produit In ListeProduits
                produit.Etat.EstSelectionne = _tousSelectionnes
            Next
            SetChangementEtatFlag(ChangementEtatFlag.PasDeChangement)
            RafraichitListeNutriments()
        End Sub

        Private Sub SetChangementEtatFlag(etat As ChangementEtatFlag)
            Me._changementEtatFlag = etat
        End Sub

        Private Sub SelectionChanged()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If Me._changementEtatFlag = ChangementEtatFlag.PasDeChangement Then
                'On Boucle sur la liste des produits de la ration pour voir s'ils sont tous sélectionnés
                Me._tousSelectionnes = True
                For Each produit In ListeProduits
                    If Not produit.Etat.EstSelectionne Then
                        Me._tousSelectionnes = False
                        Exit For
                    End If
                Next
                ' Raised by hand because the field was assigned directly.
                OnPropertyChanged("TousSelectionnes")
                RafraichitListeNutriments()
            End If
        End Sub

        ''' <summary>
        ''' Keeps EtatChanged subscriptions in step with the collection's contents; a Reset such as
        ''' Clear supplies no OldItems, so removed products keep their handler.
        ''' </summary>
        Private Sub _listeProduits_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _listeProduits.CollectionChanged
            ' si on ajoute des nouveaux produits dans la liste
            If Not IsNothing(e.NewItems) Then
                For Each produitNouveau As ProduitCalcul In e.NewItems
                    AddHandler produitNouveau.EtatChanged, AddressOf SelectionChanged
                Next
            End If
            ' si on supprime des produits dans la liste
            If Not IsNothing(e.OldItems) Then
                For Each produitDejaCalcule As ProduitCalcul In e.OldItems
                    RemoveHandler produitDejaCalcule.EtatChanged, AddressOf SelectionChanged
                Next
            End If
        End Sub

    End Class
End Namespace
