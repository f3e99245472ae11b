''' <summary>
''' Abstract base, inheriting SelectableItem, that holds four lists: Atelier,
''' IModuleRegionalElement, Presentation and Production items. Each list is Nothing until assigned.
''' Each setter replaces the whole list and raises OnPropertyChanged on every assignment, even when
''' the same list is assigned again, while adding or removing items inside a list raises nothing.
''' The protected constructor lets only derived classes create instances.
''' </summary>
Public MustInherit Class DroitsDAccessTable
    Inherits SelectableItem

    Protected Sub New()

    End Sub

    Private _listeAteliers As List(Of Atelier)
    Public Property ListeAteliers() As List(Of Atelier)
        Get
            Return Me._listeAteliers
        End Get
        Set(ByVal value As List(Of Atelier))
            Me._listeAteliers = value
            OnPropertyChanged("ListeAteliers")
        End Set
    End Property

    Private _listeModules As List(Of IModuleRegionalElement)
    Public Property ListeModules() As List(Of IModuleRegionalElement)
        Get
            Return Me._listeModules
        End Get
        Set(ByVal value As List(Of IModuleRegionalElement))
            Me._listeModules = value
            OnPropertyChanged("ListeModules")
        End Set
    End Property

    Private _listePresentations As List(Of Presentation)
    Public Property ListePresentations() As List(Of Presentation)
        Get
            Return Me._listePresentations
        End Get
        Set(ByVal value As List(Of Presentation))
            Me._listePresentations = value
            OnPropertyChanged("ListePresentations")
        End Set
    End Property

    Private _listeProductions As List(Of Production)
    Public Property ListeProductions() As List(Of Production)
        Get
            Return Me._listeProductions
        End Get
        Set(ByVal value As List(Of Production))
            Me._listeProductions = value
            OnPropertyChanged("ListeProductions")
        End Set
    End Property

End Class
