' Derives a fixed set of fattening figures once, in the constructor, from the economic criteria
' and the fattening periods. It exposes them as read-only values. Clone gives an independent copy
' because every field is a Double.
Namespace Rations.Model.Criteres
    Public Class CriteresEngraissement
        Implements ICloneable

        Public ReadOnly Property PV As Double
        Public ReadOnly Property PoidsCarcasse As Double
        Public ReadOnly Property PrixAchatAnimal As Double
        Public ReadOnly Property Rendement As Double
        Public ReadOnly Property PoidsEntree As Double
        Public ReadOnly Property PrixAchatKg As Double
        Public ReadOnly Property PvFinEngr As Double
        Public ReadOnly Property PvDebFinition As Double
        Public ReadOnly Property PVPris As Double
        Public ReadOnly Property PVsortie As Double
        Public ReadOnly Property PvMilieuEngraissement As Double
        Public ReadOnly Property GMQ_bande_predit As Double

        Public Sub New(ByVal critetesProductions As CriteresProduction, ByVal criteresEconomiquesEnCours As CriteresEconomiques, ByVal listePeriodesEngraissement As List(Of PeriodeEngraissement))
            ' ReadOnly auto-properties are assigned through their generated backing fields, which
            ' the language allows only here in the constructor.
            Me._PoidsCarcasse = criteresEconomiquesEnCours.PVcarc
            Me._PrixAchatAnimal = criteresEconomiquesEnCours.PrixAchatAnimal
            Me._Rendement = criteresEconomiquesEnCours.Rendement
            Me._PoidsEntree = criteresEconomiquesEnCours.PoidsEntree
            Me._PrixAchatKg = criteresEconomiquesEnCours.PrixAchatKg
            ' With an empty period list, both values stay 0. Example: PoidsCarcasse 420, Rendement
            ' 60 and a last period PV of 680. Then 420 / 60 * 100 = 700 and 700 - 680 = 20, so
            ' PvDebFinition = 660.
            If Not IsNothing(listePeriodesEngraissement.LastOrDefault()) Then
                Me._PvFinEngr = listePeriodesEngraissement.LastOrDefault().PV
                Me._PvDebFinition = Me.PvFinEngr - (Me.PoidsCarcasse / Me.Rendement * 100 - Me.PvFinEngr)
            End If
            Me._PVsortie = criteresEconomiquesEnCours.PVsortie
            ' Example: PVsortie 700 and PoidsEntree 300 give PVPris 400.
            Me._PVPris = Me.PVsortie - Me.PoidsEntree
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function
    End Class
End Namespace
