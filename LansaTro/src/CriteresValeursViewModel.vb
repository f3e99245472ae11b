' Holds the current selection (AtelierEnCours, ProductionEnCours, RaceEnCours, PhaseEnCours,
' TypeRationEnCours, NiveauEnCours) that subclasses read when loading and saving. It also declares
' abstract members for the baseline list, the edited list, loading, change detection and saving.
' Subclasses own the list storage, and NettoyerValeurs empties both lists through their
' properties.
Imports LansaTro.Declarations
Public MustInherit Class CriteresValeursViewModel

    ''' <summary>
    ''' The selections are stored as Object, except the ration type, and are converted back to the
    ''' property types when read.
    ''' </summary>
    Private _atelierEnCours, _productionEnCours, _raceEnCours, _PhaseEnCours As Object, _typeRationEnCours As TypeRation, _niveauEnCours As Object


    Public MustOverride Sub SauvegarderValeurs(listeValeurs As IList)

    Public MustOverride Property ValeursEnCours As IList

    Public MustOverride Property ValeursSource As IList

    Public MustOverride Function ModificationApportee() As Boolean


    Public MustOverride Function ChargerValeurs() As IList

    Public MustOverride Sub Init()

    Protected Sub New()


    End Sub


    Public Property AtelierEnCours() As Atelier
        Get
            Return _atelierEnCours
        End Get
        Set(ByVal value As Atelier)
            _atelierEnCours = value
        End Set
    End Property

    Public Property ProductionEnCours() As Production
        Get
            Return _productionEnCours
        End Get
        Set(ByVal value As Production)
            _productionEnCours = value
        End Set
    End Property
    Public Property RaceEnCours() As Race
        Get
            Return _raceEnCours
        End Get
        Set(ByVal value As Race)
            _raceEnCours = value
        End Set
    End Property
    Public Property PhaseEnCours() As Phase
        Get
            Return _PhaseEnCours
        End Get
        Set(ByVal value As Phase)
            _PhaseEnCours = value
        End Set
    End Property
    Public Property TypeRationEnCours() As TypeRation
        Get
            Return _typeRationEnCours
        End Get
        Set(ByVal value As TypeRation)
            _typeRationEnCours = value
        End Set
    End Property

    Public Property NiveauEnCours() As Niveau
        Get
            Return _niveauEnCours
        End Get
        Set(ByVal value As Niveau)
            _niveauEnCours = value
        End Set
    End Property
    Public Sub NettoyerValeurs()
        ' Both lists come from the subclass, so Init must have run first. Clearing them lets a
        ' later ChargerValeurs start again from matching empty lists.
        Me.ValeursEnCours.Clear()
        Me.ValeursSource.Clear()
    End Sub

End Class
