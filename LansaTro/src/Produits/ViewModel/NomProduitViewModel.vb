' Wraps a NomProduit so a view can edit its name and ration name. Both setters store the text in
' upper case, send a change notification and raise ProduitChanged, and AfficheNomRation is derived
' from the ration name.
Namespace Produits.ViewModel
Public Class NomProduitViewModel
    Inherits MyBaseViewModel

    Public Event ProduitChanged()

    Private ReadOnly _nomProduit As LansaTro.Produits.Model.NomProduit

    Public Sub New(ByVal nomProduit As LansaTro.Produits.Model.NomProduit)
        _nomProduit = nomProduit
    End Sub

    Public Property Nom() As String
        Get
            Return _nomProduit.Nom
        End Get
        Set(ByVal value As String)
            ' value must not be Nothing, because ToUpperInvariant is called on it before anything
            ' is stored.
            _nomProduit.Nom = value.ToUpperInvariant()
            OnPropertyChanged(Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public Property NomRation() As String
        Get
            Return _nomProduit.NomRation
        End Get
        Set(ByVal value As String)
            _nomProduit.NomRation = value.ToUpperInvariant()
            OnPropertyChanged(Reflection.MethodBase.GetCurrentMethod())
            ' AfficheNomRation depends on NomRation, so its getter is notified too. If that
            ' property is renamed, GetProperty returns Nothing and this line throws.
            OnPropertyChanged(GetType(NomProduitViewModel).GetProperty("AfficheNomRation").GetGetMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public ReadOnly Property AfficheNomRation() As Boolean
        Get
            ' Gives False for both an empty string and Nothing, because Visual Basic string
            ' comparison treats Nothing as "".
            Return (_nomProduit.NomRation <> "")
        End Get
    End Property

End Class
End Namespace
