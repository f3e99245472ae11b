' Places a marker on a three-band gauge (red, orange, green) for one production indicator. Init
' reads the value of nutrient code 132 from the current step's nutrient list. It then uses the
' indicator's Min, Min2, Min3 and Max thresholds to pick the band the value falls in and passes
' that band to DeplacerIndicateur. DeplacerIndicateur maps the value linearly onto a horizontal
' span of 2 to 200 units and stores the result in Position and Margin, so Init must run before
' either is read.
Imports System.Windows

Public Class GrapheOptiphibreView

    Public Property Affichage As Visibility
    Public Property Titre As String
    Public Property Margin As Thickness
    Public Property Position As Single

    Public Function Init(ByVal rationEnCours As Ration, ByVal indicateur As IndicateurProduction, ByVal donnees As DonneesCalcul) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Titre = indicateur.IndicateurX.NomAffichage
        Dim valeurDebutZoneRouge As Single = CType(indicateur.Min, Single)
        Dim valeurDebutZoneOrange As Single = CType(indicateur.Min2, Single)
        Dim valeurDebutZoneVerte As Single = CType(indicateur.Min3, Single)

        Dim valeurFinZoneVerte As Single = CType(indicateur.Max, Single)

        Dim valeurGrapheAAfficher As Single = 0

        ' If no nutrient matches, the displayed value stays 0. SingleOrDefault throws if more than
        ' one nutrient has code 132.
        Dim nutrimentOP As NutrimentCalcul = donnees.ListeNutrimentsEtapeEnCours.Where(Function(sourceDB) sourceDB.Code_nutriment = 132).SingleOrDefault()
        If Not IsNothing(nutrimentOP) Then
            valeurGrapheAAfficher = nutrimentOP.Valeur
        End If

        ' The comparisons are strict, so a value equal to a threshold goes to the higher band at
        ' its start. For example, a value equal to Min2 is drawn at the start of the orange
        ' segment.
        If valeurGrapheAAfficher > valeurDebutZoneRouge Then
            If valeurGrapheAAfficher < valeurDebutZoneOrange Then
                DeplacerIndicateur(valeurDebutZoneRouge, valeurDebutZoneOrange, valeurGrapheAAfficher, ZonesOptipHibre.zoneRouge)
            Else
                If valeurGrapheAAfficher < valeurDebutZoneVerte Then
                    DeplacerIndicateur(valeurDebutZoneOrange, valeurDebutZoneVerte, valeurGrapheAAfficher, ZonesOptipHibre.zoneOrange)
                Else
                    If valeurGrapheAAfficher < valeurFinZoneVerte Then
                        DeplacerIndicateur(valeurDebutZoneVerte, valeurFinZoneVerte, valeurGrapheAAfficher, ZonesOptipHibre.zoneVerte)
                    Else
                        ' At or above Max, the marker is pinned to the end of the green segment,
                        ' Position 200.
                        DeplacerIndicateur(valeurDebutZoneVerte, valeurFinZoneVerte, valeurFinZoneVerte, ZonesOptipHibre.zoneVerte)
                    End If
                End If
            End If
        Else
            ' At or below Min, the marker is pinned to the start of the red segment, Position 2.
            DeplacerIndicateur(valeurDebutZoneRouge, valeurDebutZoneOrange, valeurDebutZoneRouge, ZonesOptipHibre.zoneRouge)
        End If
        Return True
    End Function

    Private Sub DeplacerIndicateur(ByVal debutZone As Single, ByVal finZone As Single, ByVal valeur As Single, ByVal zone As ZonesOptipHibre)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim debutAire As Integer = 2
        Dim finAire As Integer = 200

        ' With a span of 2 to 200, each segment is 198 / 3 = 66 wide, giving segments 2–68, 68–134
        ' and 134–200.
        Dim debutRouge As Integer = (finAire - debutAire) / 3 + debutAire
        Dim debutOrange As Integer = 2 * (finAire - debutAire) / 3 + debutAire

        Dim valeurRelative As Single
        Dim deplacementZoneConcernee As Single

        ' This is the fraction of the way through the band. For example, a value halfway between
        ' Min2 and Min3 gives 0.5, so Position = 68 + 0.5 * 66 = 101.
        valeurRelative = (valeur - debutZone) / (finZone - debutZone)

        Select Case zone
            Case ZonesOptipHibre.zoneRouge
                Position = debutAire
                deplacementZoneConcernee = debutRouge - debutAire
            Case ZonesOptipHibre.zoneOrange
                Position = debutRouge
                deplacementZoneConcernee = debutOrange - debutRouge
            Case ZonesOptipHibre.zoneVerte
                Position = debutOrange
                deplacementZoneConcernee = finAire - debutOrange
        End Select

        Position += valeurRelative * deplacementZoneConcernee
        ' Position becomes the left offset, with a fixed top offset of 5.
        Margin = New Thickness(Position, 5, 0, 0)
    End Sub
End Class
