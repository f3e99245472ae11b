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
            Dim gph As New IndicateurGpH : gph.Calculer(dto) : .GpH = gph.GpH : Me.RisqueAcidogene = gph.RisqueAcidogene
        End With
        Me.Camambert = New IndicateurCamambert
        Me.Camambert.Calculer(dto)
        Me.CO2 = New Rations.Indicateurs.Model.IndicateurCO2(dto, dto)
    End Sub

    ''' <summary>The ratios of the step's gauges (CalculeIndicateurs), each named as its indicator code.</summary>
    Public Property Camambert As IndicateurCamambert
    Public Property RisqueAcidogene As Single

    ''' <summary>
    ''' The value a gauge shows for indicator codeIndicateur (CodesIndicateurs) of the step: the
    ''' IndicateurCamambert ratio of that name, the GpH and acidosis risk, or the nutrient of that
    ''' name; 0 for another code or before the step's indicators were worked out.
    ''' </summary>
    Public Shared Function RenvoieValeurCamambert(codeIndicateur As Integer, donneesEnCours As DonneesCalcul) As Single
        Dim vm = donneesEnCours.IndicateurDonneesViewModel
        Dim c = vm.Camambert
        If IsNothing(c) Then Return 0
        Select Case codeIndicateur
            Case CodesIndicateurs.GLUF4 : Return c.GLUF4
            Case CodesIndicateurs.MAF4 : Return c.MAF4
            Case CodesIndicateurs.GR : Return c.GR
            Case CodesIndicateurs.AGI : Return c.AGI
            Case CodesIndicateurs.AGS : Return c.AGS
            Case CodesIndicateurs.MPRC : Return c.MPRC
            Case CodesIndicateurs.MPIC : Return c.MPIC
            Case CodesIndicateurs.IdealPro : Return c.IdealPro
            Case CodesIndicateurs.EFFI4 : Return c.EFFI4
            Case CodesIndicateurs.Appetit : Return c.Appetit
            Case CodesIndicateurs.MGR : Return c.MGR
            Case CodesIndicateurs.MGRC : Return c.MGRC
            Case CodesIndicateurs.MGP : Return c.MGP
            Case CodesIndicateurs.AGIR : Return c.AGIR
            Case CodesIndicateurs.AGIRC : Return c.AGIRC
            Case CodesIndicateurs.AGIP : Return c.AGIP
            Case CodesIndicateurs.EFFIMAT : Return c.EffiMat
            Case CodesIndicateurs.BalanceAcidesAmines : Return c.Balance
            Case CodesIndicateurs.GPH : Return vm.ListeIndicateursCalcul.GpH
            Case CodesIndicateurs.RisqueAcidogene : Return vm.RisqueAcidogene
            Case CodesIndicateurs.LysDi : Return ValeurNutriment(donneesEnCours, CodesNutriments.LYSDI)
            Case CodesIndicateurs.Metdi : Return ValeurNutriment(donneesEnCours, CodesNutriments.METDI)
            Case CodesIndicateurs.BACA : Return ValeurNutriment(donneesEnCours, CodesNutriments.BACA)
            Case CodesIndicateurs.GLRum : Return ValeurNutriment(donneesEnCours, CodesNutriments.GLRum)
            Case CodesIndicateurs.MaFlash : Return ValeurNutriment(donneesEnCours, CodesNutriments.MaFlash)
            Case Else : Return 0
        End Select
    End Function

    Private Shared Function ValeurNutriment(donneesEnCours As DonneesCalcul, codeNutriment As Integer) As Single
        Return donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(n) n.Code_nutriment = codeNutriment).Select(Function(n) n.Valeur).FirstOrDefault
    End Function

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
