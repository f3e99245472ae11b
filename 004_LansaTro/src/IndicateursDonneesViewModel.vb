''' <summary>
''' The indicators worked out for one calculation step (DonneesCalcul.IndicateurDonneesViewModel).
''' </summary>
Public Class IndicateursDonneesViewModel
    Implements ICloneable

    Public Property ListeIndicateursCalcul As New IndicateursCalcul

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
