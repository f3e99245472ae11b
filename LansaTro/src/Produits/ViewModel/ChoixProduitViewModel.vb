' Loads, for one location, the list of products a user can pick from, and reports whether a pick
' was made. The constructor stores the location and immediately fills ListeProduits through the
' repository returned for that location. The view binds ListeProduits and ProduitChoisi, and a
' caller later asks Valider for the outcome. Each property setter raises a change notification
' named after its property.
Namespace Produits.ViewModel

    Public Class ChoixProduitViewModel
        Inherits MyBaseViewModel
        Private _location As EnumsApplication.Location

        ReadOnly Property Location As EnumsApplication.Location
            Get
                Return _location
            End Get
        End Property

        ''' <summary>
        ''' Selection state of this chooser; a parent holding several choosers reads and sets its
        ''' EstSelectionne flag to decide which one is active.
        ''' </summary>
        Private _etat As New Etat
        Property Etat As Etat
            Get
                Return _etat
            End Get
            Set(value As Etat)
                _etat = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End Set
        End Property

        Sub New(location As EnumsApplication.Location)
            _location = location
            ChargerListeProduit()
        End Sub

        Private _listeProduits As List(Of Model.ProduitSnapshot)
        Property ListeProduits As List(Of Model.ProduitSnapshot)
            Get
                Return _listeProduits
            End Get
            Set(value As List(Of Model.ProduitSnapshot))
                _listeProduits = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End Set
        End Property

        Private _produitChoisi As Model.ProduitSnapshot
        Property ProduitChoisi As Model.ProduitSnapshot
            Get
                Return _produitChoisi
            End Get
            Set(value As Model.ProduitSnapshot)
                _produitChoisi = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End Set
        End Property

        Sub ChargerListeProduit()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' Any exception from getting the repository or the list is logged and swallowed,
            ' leaving ListeProduits unchanged (Nothing on first load), so the constructor does not
            ' fail because of loading.
            Try
                Dim produitRepository = Model.ProduitService.RenvoieRepository(_location)
                ' filtre pour n'avoir que les produits fini
                ListeProduits = produitRepository.GetListeProduits(False, True, False, False, False, Nothing, False)
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End Sub

        Function Valider() As ChoixProduitValidation
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' Only the presence of a selection is checked: any non-Nothing product is Valide,
            ' otherwise the result is ProduitVide.
            If Not IsNothing(_produitChoisi) Then
                Return ChoixProduitValidation.Valide
            Else
                Return ChoixProduitValidation.ProduitVide
            End If
        End Function


    End Class

End Namespace
