''' <summary>
''' The indicators worked out for one calculation step (DonneesCalcul.IndicateurDonneesViewModel).
''' </summary>
Public Class IndicateursDonneesViewModel
    Implements ICloneable

    Public Property ListeIndicateursCalcul As New IndicateursCalcul
    ''' <summary>The climate impact of the step (CalculeIndicateurs), shown and printed by the carbon screens.</summary>
    Public Property CO2 As Rations.Indicateurs.Model.IndicateurCO2

    ''' <summary>
    ''' Works out the step's indicators from dto with the indicator calculators and keeps each
    ''' result under its own name in ListeIndicateursCalcul, then the climate impact. The first
    ''' phase's figures of a two-phase ration travel in dto itself.
    ''' </summary>
    Public Sub CalculeIndicateurs(dto As dtoIndicateurs)
        With Me.ListeIndicateursCalcul
            Dim perteLait As New IndicateurPerteLait : perteLait.Calculer(dto) : .PerteLait = perteLait.PerteLait.GetValueOrDefault
            Dim co2Lait As New IndicateurCO2 : co2Lait.Calculer(dto) : .CO2 = co2Lait.CO2
            Dim ndf As New IndicateurNDF : ndf.Calculer(dto) : .DNDF = ndf.dNDF : .NdfIndig = ndf.NdfIndig
            Dim eau As New IndicateurBesoinEau : eau.Calculer(dto) : .BesoinEnEau = eau.BesoinEnEau
            Dim ecmmsi As New IndicateurECMMSI : ecmmsi.Calculer(dto) : .ECMMSI = ecmmsi.ECMMSI
            Dim gmqVeau As New IndicateurGMQVeau : gmqVeau.Calculer(dto) : .GMQVeau = gmqVeau.GMQVeau
            Dim gmqAgneau As New IndicateurGMQAgneau : gmqAgneau.Calculer(dto) : .GMQAgneau = gmqAgneau.GMQAgneau
            Dim bio As New IndicateurBIO : bio.Calculer(dto) : .PourC2 = bio.PourC2 : .PourConcentres = bio.PourConcentres
            Dim verilait As New IndicateurVerilait : verilait.Calculer(dto) : .Verilait = verilait.Verilait
            Dim optipHibre As New IndicateurOptipHibre : optipHibre.Calculer(dto) : .OptipHibre = optipHibre.OptipHibre
            .GpH = GetGpH(dto)
        End With
        Me.CO2 = New Rations.Indicateurs.Model.IndicateurCO2(dto, dto)
    End Sub

    ''' <summary>The indicators of one supplementation level, worked out as those of a step.</summary>
    Public Sub CalculeIndicateursCI(dto As dtoIndicateurs)
        CalculeIndicateurs(dto)
    End Sub

    ''' <summary>The GpH indicator of the step described by dto (IndicateurGpH).</summary>
    Public Function GetGpH(dto As dtoIndicateurs) As Single
        Dim indicateur As New IndicateurGpH
        indicateur.Calculer(dto)
        Return indicateur.GpH
    End Function

    ''' <summary>The acidosis risk worked out with the GpH indicator (IndicateurGpH).</summary>
    Public Function GetRisqueAcidogene(dto As dtoIndicateurs) As Single
        Dim indicateur As New IndicateurGpH
        indicateur.Calculer(dto)
        Return indicateur.RisqueAcidogene
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie = DirectCast(Me.MemberwiseClone(), IndicateursDonneesViewModel)
        copie.ListeIndicateursCalcul = CType(FunctionsApplication.CloneObjet(Me.ListeIndicateursCalcul), IndicateursCalcul)
        Return copie
    End Function
End Class
