''' <summary>
''' Estimates lamb GMQ as the target GmqAgneaux plus the growth that the energy and protein surplus
''' per lamb allows, keeping the lower of the two, times the herd effect. Production code 54 instead
''' scales the target by the UFL supply-to-need ratio and stops there.
''' </summary>
Public Class IndicateurGMQAgneau
    Inherits CalculeIndicateur
    Private _gmqAgneau As Single
    Public Property GMQAgneau() As Single
        Get
            Return _gmqAgneau
        End Get
        Set(ByVal value As Single)
            _gmqAgneau = value
        End Set
    End Property

    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim TR As Single
        Dim MA As Single
        Dim GMQAgnZUFL As Single
        Dim GMQAgnZMAEf As Single
        Dim GMQAgnZMin As Single
        Dim ET As Single = dtoIndicateurs.criteresElevageEnCours.EffetTroupeau
        Dim PT As Single = dtoIndicateurs.criteresEnCours.GmqAgneaux
        Dim GMQAGN As Single
        Dim NA As Single = dtoIndicateurs.criteresEnCours.NbAgneaux
        ' A herd effect of 0 counts as 1, so an unset effect does not zero the result.
        If ET = 0 Then ET = 1
        If dtoIndicateurs.codeProduction = 54 Then
            GMQAgneau = (dtoIndicateurs.apportsEnCours.UFL / dtoIndicateurs.besoinsEnCours.UFL) * dtoIndicateurs.criteresEnCours.GmqAgneaux
            Exit Sub
        End If
        Dim apportSystemeProteique As Single = 0
        Dim besoinSystemeProteique As Single = 0
        ' Any other protein system leaves the supply at 0, which sends the calculation to the
        ' branch that sets 0.
        Select Case dtoIndicateurs.correctionsEnCours.SystemeProteique
            Case SystemeProteique.MAEff
                apportSystemeProteique = dtoIndicateurs.apportsEnCours.SystemeProteique.MAEff
                besoinSystemeProteique = dtoIndicateurs.besoinsEnCours.SystemeProteique.MAEff
            Case SystemeProteique.MAT
                apportSystemeProteique = dtoIndicateurs.apportsEnCours.SystemeProteique.MAT
                besoinSystemeProteique = dtoIndicateurs.besoinsEnCours.SystemeProteique.MAT
        End Select
        If dtoIndicateurs.apportsEnCours.UFL > 0 And apportSystemeProteique > 0 And Not NA = 0 Then
            ' Example: target 250, a UFL surplus of 0.38 and 2 lambs give 250 + 0.38 / 2 / 0.0038
            ' = 300; a deficit lowers the target the same way.
            GMQAgnZUFL = PT + ((dtoIndicateurs.apportsEnCours.UFL - dtoIndicateurs.besoinsEnCours.UFL) / NA / 0.0038)
            GMQAgnZMAEf = PT + ((apportSystemeProteique - besoinSystemeProteique) / 0.66 / NA / 0.41)
            GMQAGN = Math.Min(GMQAgnZUFL, GMQAgnZMAEf)
            GMQAgneau = GMQAGN * ET
        Else
            GMQAgneau = 0
        End If


    End Sub
End Class
