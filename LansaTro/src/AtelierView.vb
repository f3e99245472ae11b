''' <summary>
''' The view behind FicheAtelier: the workshop opened through AtelierViewModel, as the sheet binds it.
''' </summary>
Public Class AtelierView
    Private ReadOnly model As New AtelierViewModel
    Private atelier As Atelier

    Public Property ListeRaces As List(Of Race)
    Public ReadOnly Property Especes As List(Of Espece) = EspeceViewModel.GetListeElements()

    Public Property Nom As String
        Get
            Return atelier.Nom
        End Get
        Set(value As String)
            atelier.Nom = value
        End Set
    End Property

    Public Property Ecologique As Boolean
        Get
            Return atelier.Bilan_economique_manuel
        End Get
        Set(value As Boolean)
            atelier.Bilan_economique_manuel = value
        End Set
    End Property

    Public Property Evremex As Boolean
        Get
            Return atelier.Evremex.GetValueOrDefault
        End Get
        Set(value As Boolean)
            atelier.Evremex = value
        End Set
    End Property

    ''' <summary>
    ''' The species typed or picked in the combo; a name no species has leaves the workshop's species.
    ''' </summary>
    Public Property Espece As String
        Get
            Return If(IsNothing(atelier.EspeceX), "", atelier.EspeceX.Nom)
        End Get
        Set(value As String)
            Dim choisie = Especes.FirstOrDefault(Function(e) e.Nom = value)
            If Not IsNothing(choisie) Then atelier.EspeceX = choisie
        End Set
    End Property

    Public Sub AfficherElement(element As Atelier)
        atelier = model.OpenAtelier(element)
        ListeRaces = model.ChargerListeRaces()
    End Sub

    Public Sub ModifierElement(element As Atelier)
        AfficherElement(element)
    End Sub

    ''' <summary>
    ''' sender is the row's CheckBox, whose DataContext is the race it ticks or unticks.
    ''' </summary>
    Public Sub ListeRacesClick(sender As Object)
        Dim race As Race = sender.DataContext
        race.Etat.EstSelectionne = sender.IsChecked
        ListeRaces = model.RafraichitListeRaces(ListeRaces, race.Code_race)
    End Sub
End Class
