' Holds the lock information for a product: the road books and calculations that VerrouxRepository
' loads for a product code, a visibility flag, and an exit-only button view-model. The
' parameterless constructor creates a hidden instance with no lists. The Id constructor loads both
' lists and then shows itself. AfficheRoadBook and AfficheCalcul are derived from whether each
' list has entries, and they are notified from the list setters.
Imports System.Reflection
Namespace Produits.ViewModel
Public Class VerrouxProduitsVM
    Inherits MyBaseViewModel
    Private _listeNutriRoadBooks As List(Of LansaTro.Produits.Model.RoadBookSnapshot)
    Private _listeCalculs As List(Of LansaTro.Produits.Model.CalculSnapshot)
    Private _ButtonViewModel As ExitOnlyView
    
    Public Sub New()
        ' The lists stay Nothing here, so AfficheRoadBook and AfficheCalcul both report False.
        Affiche = False
        ButtonViewModel = New ExitOnlyView
        ButtonViewModel.MiseAJourAffichageBoutonAction()
    End Sub

    Public Sub New(codeProduit As Id)
        ButtonViewModel = New ExitOnlyView
        ButtonViewModel.MiseAJourAffichageBoutonAction()
        ' The lists are loaded before Affiche becomes True, so a view reacting to Affiche already
        ' sees them.
        ChargerVerrou(codeProduit)
        Affiche = True
    End Sub

    Public Property ListeNutriRoadBooks As List(Of LansaTro.Produits.Model.RoadBookSnapshot)
        Get
            Return _listeNutriRoadBooks
        End Get
        Set(value As List(Of LansaTro.Produits.Model.RoadBookSnapshot))
            _listeNutriRoadBooks = value
            OnPropertyChanged(MethodBase.GetCurrentMethod)
            ' The derived flag has no setter of its own, so it is notified whenever the list is
            ' replaced.
            OnPropertyChanged("AfficheRoadBook")
        End Set
    End Property

    Public Property ListeCalculs As List(Of LansaTro.Produits.Model.CalculSnapshot)
        Get
            Return _listeCalculs
        End Get
        Set(value As List(Of LansaTro.Produits.Model.CalculSnapshot))
            _listeCalculs = value
            OnPropertyChanged(MethodBase.GetCurrentMethod)
            OnPropertyChanged("AfficheCalcul")
        End Set
    End Property

    Public Property ButtonViewModel As ExitOnlyView 
        Get
            Return _ButtonViewModel
        End Get
        Set(value As ExitOnlyView)
            _ButtonViewModel = value
            OnPropertyChanged(MethodBase.GetCurrentMethod)
        End Set
    End Property


    Public ReadOnly Property AfficheRoadBook As Boolean
        Get
            ' A list that is Nothing or empty gives False; any entry gives True.
            If Not IsNothing(_listeNutriRoadBooks) AndAlso _listeNutriRoadBooks.Count > 0 Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property AfficheCalcul As Boolean
        Get
            If Not IsNothing(_listeCalculs) AndAlso _listeCalculs.Count > 0 Then Return True
            Return False
        End Get
    End Property

    Private _affiche As Boolean = False
    Public Property Affiche As Boolean
        Get
            Return _affiche
        End Get
        Set(value As Boolean)
            _affiche = value
            OnPropertyChanged(MethodBase.GetCurrentMethod)
        End Set
    End Property

    Private Sub ChargerVerrou(codeProduit As Id)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Each assignment goes through the property setter, which also raises the matching Affiche
        ' notification.
        ListeNutriRoadBooks = Repository.VerrouxRepository.ChargerListeRoadBooks(codeProduit)
        ListeCalculs = Repository.VerrouxRepository.ChargerListeCalculs(codeProduit)
    End Sub

    ''' <summary>
    ''' Afficher and Fermer only toggle visibility; neither reloads the lists.
    ''' </summary>
    Friend Sub Afficher()
        Affiche = True
    End Sub

    Friend Sub Fermer()
        Affiche = False
    End Sub

End Class

End Namespace
