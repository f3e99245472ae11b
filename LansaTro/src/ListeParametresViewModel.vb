''' <summary>
''' Exposes the parameter list of the current breeder and workshop, loaded once at construction from
''' a ParametresModel built for them. Change detection and saving go to that same model instance, so
''' what is shown and what is saved come from one object.
''' </summary>
Public Class ListeParametresViewModel
    Inherits EleveurAtelierBase

    Private _model As ParametresModel
    Private _listeParametres As List(Of ParametreAtelierElevage)
    Public Property ListeParametres() As List(Of ParametreAtelierElevage)
        Get
            Return _listeParametres
        End Get
        Set(ByVal value As List(Of ParametreAtelierElevage))
            ' Only replacing the whole list raises a notification; edits to items inside it raise
            ' none here.
            _listeParametres = value
            OnPropertyChanged("ListeParametres")
        End Set
    End Property

    Public Sub New(eleveurAtelierState As EleveurAtelierState)
        MyBase.New(eleveurAtelierState)
        _model = New ParametresModel(eleveurAtelierState.EleveurEnCours, eleveurAtelierState.AtelierEnCours)
        Me.ListeParametres = _model.ChargerListeParametreAtelierElevage()
    End Sub

    Friend Overrides Function ModificationApportee() As Boolean
        Return _model.ModificationApportee()
    End Function

    Friend Overrides Function Enregistrer() As Boolean
        Return _model.SauvegarderParametres()
    End Function

    Friend Overrides Sub ValiderModifications()
        ModificationApportee()
    End Sub

End Class
