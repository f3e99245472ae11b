' Hosts a product chooser dialog with validate and close buttons, in one of two modes fixed at
' construction. Without arguments it is a product creation: three choosers for ELEVEUR, REGIONAL
' and NATIONAL are built, the ELEVEUR one preselected, and AffichageChoixTables is True. With a
' location it wraps a single chooser for that location. On a validate click the active chooser is
' checked, and either a message asks for a product or the Valider event carries the chosen product
' to the caller; the close button only raises Fermer.
Namespace Produits.ViewModel

    Public Class CopieProduitExistantViewModel
        Inherits MyBaseViewModel
        Private ReadOnly _location As EnumsApplication.Location
        Private ReadOnly _creationProduit As Boolean

        Sub New()
            ' ceci permet de faire apparaitre un choix libre sur tous les niveaux
            ' le choix viewmodel sera Nothing
            ' creation d'un produit
            _creationProduit = True
            ' Each ChoixProduitViewModel constructor loads its product list right away, so this
            ' mode loads three lists from three location repositories.
            ChoixEleveurViewModel = New ChoixProduitViewModel(EnumsApplication.Location.ELEVEUR)
            ChoixRegionalViewModel = New ChoixProduitViewModel(EnumsApplication.Location.REGIONAL)
            ChoixNationalViewModel = New ChoixProduitViewModel(EnumsApplication.Location.NATIONAL)
            ' Preselecting the ELEVEUR chooser means that, until the user changes the selection,
            ' validation in creation mode has an active chooser to check.
            ChoixEleveurViewModel.Etat.EstSelectionne = True
        End Sub
        ''' <summary>
        ''' In this mode _location drives Entete, and the three level choosers stay Nothing; the
        ''' validate handler does not use them because it only loops over them when _creationProduit
        ''' is True.
        ''' </summary>
        Sub New(location As EnumsApplication.Location)
            ' creer un produit identique à un produit existant sur une location
            _location = location
            _creationProduit = False
            ChoixViewModel = New ChoixProduitViewModel(location)
        End Sub

        Public Event Valider(produit As Model.ProduitSnapshot)
        Public Event Fermer()

        ''' <summary>
        ''' WithEvents ties the button clicks to the handlers below; assigning a new instance
        ''' through BoutonViewModel moves those handlers to it.
        ''' </summary>
        Private WithEvents _boutonViewModel As New ValiderFermerButtonsView
        Public Property BoutonViewModel() As ValiderFermerButtonsView
            Get
                Return _boutonViewModel
            End Get
            Set(value As ValiderFermerButtonsView)
                _boutonViewModel = value
            End Set
        End Property

        ReadOnly Property Entete As String
            Get
                ' Creation produit
                If _creationProduit Then
                    Return Traduire("Créer un produit depuis")
                Else
                    Select Case _location
                        Case EnumsApplication.Location.ELEVEUR
                            Return Traduire("Choix produit eleveurs")
                        Case EnumsApplication.Location.REGIONAL
                            Return Traduire("Choix produit client")
                        Case EnumsApplication.Location.NATIONAL
                            Return Traduire("Choix produit national")
                        Case EnumsApplication.Location.MONDIAL
                            Return Traduire("Choix produit mondial")
                    End Select
                    ' Reached for any location value not listed above, giving an empty header.
                    Return ""
                End If
            End Get
        End Property


        Private _choixViewModel As ChoixProduitViewModel
        ' ce ChoixViewModel correspond au choix quand pas de creation produit
        ' il n'y a pas de header et switch entre client et ini pour le menu principal
        Public Property ChoixViewModel() As ChoixProduitViewModel
            Get
                Return _choixViewModel
            End Get
            Set(value As ChoixProduitViewModel)
                _choixViewModel = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End Set
        End Property

        Private _choixRegionalViewModel As ChoixProduitViewModel
        Public Property ChoixRegionalViewModel() As ChoixProduitViewModel
            Get
                Return _choixRegionalViewModel
            End Get
            Set(value As ChoixProduitViewModel)
                _choixRegionalViewModel = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End Set
        End Property

        Private _choixNationalViewModel As ChoixProduitViewModel
        Public Property ChoixNationalViewModel() As ChoixProduitViewModel
            Get
                Return _choixNationalViewModel
            End Get
            Set(value As ChoixProduitViewModel)
                _choixNationalViewModel = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End Set
        End Property

        Private _choixEleveurViewModel As ChoixProduitViewModel
        Public Property ChoixEleveurViewModel() As ChoixProduitViewModel
            Get
                Return _choixEleveurViewModel
            End Get
            Set(value As ChoixProduitViewModel)
                _choixEleveurViewModel = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End Set
        End Property

        ''' <summary>
        ''' Mirrors _creationProduit: True in creation mode, False when a single location was given.
        ''' </summary>
        ReadOnly Property AffichageChoixTables() As Boolean
            Get
                If _creationProduit Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Private Sub BoutonViewModel_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles _boutonViewModel.BtnFermerClick
            ' envoi de l'evenement fermer vers IHM
            RaiseEvent Fermer()
        End Sub

        Private Sub BoutonViewModel_BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles _boutonViewModel.BtnValiderClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not _creationProduit Then
                ' dans ce cas il n'y a qu'un choix possible
                ValiderChoixProduit(_choixViewModel)
            Else

                ' dans le cas d'une creation de produit il faut
                ' trouver le type de location choisie
                ' et renvoyer l'evenement avec le produit choisi
                For Each _choix In {_choixEleveurViewModel, _choixRegionalViewModel, _choixNationalViewModel}.ToList
                    If _choix.Etat.EstSelectionne Then
                        ValiderChoixProduit(_choix)
                        Exit For
                    End If
                Next
            End If

        End Sub

        Private Sub ValiderChoixProduit(choixViewModel As ChoixProduitViewModel)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            ' The chooser's Valider only tests that a product is chosen; on ProduitVide a
            ' translated message is shown and no event is raised, and any other result is ignored.
            Select Case choixViewModel.Valider

                Case ChoixProduitValidation.ProduitVide
                    ' un produit est requis
                    FunctionsApplication.MsgBox(Traduire("Choisissez un produit !"))

                Case ChoixProduitValidation.Valide
                    ' The chosen ProduitSnapshot goes to whoever handles Valider; this class
                    ' raises no Fermer here, so closing is left to the handler.
                    RaiseEvent Valider(choixViewModel.ProduitChoisi)
                Case Else
            End Select
        End Sub


    End Class

End Namespace
