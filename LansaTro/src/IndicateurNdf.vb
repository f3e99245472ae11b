' Derives NDF indicators from the current nutrient values: NDF as the digestible share of fibre in
' percent, dNDF as the fraction that is not indigestible, and NdfIndig copied straight from the
' nutrients. When the Proficell action and the OptipHibre publication flag both hold, the NDF
' result and the stored value of nutrient code 132 in both step lists are raised by 10%.
Imports CaltalinSetup

Public Class IndicateurNDF
    Inherits CalculeIndicateur
    '------------------------------------------------------------------------------
    ' Indicateur NDF
    '------------------------------------------------------------------------------
    Private _ndf As Single
    Private _dndf As Single
    '----------------------------------------------------------------------------------
    ' Propriétés
    '----------------------------------------------------------------------------------
    Public Property NDF() As Single
        Get
            Return _ndf
        End Get
        Set(ByVal value As Single)
            _ndf = value
        End Set
    End Property

    Public Property dNDF() As Single
        Get
            Return _dndf
        End Get
        Set(ByVal value As Single)
            _dndf = value
        End Set
    End Property

    Private _ndfIndig As Single?
    Public Property NdfIndig() As Single?
        Get
            Return _ndfIndig
        End Get
        Set(ByVal value As Single?)
            ' Assignment is skipped when IsEquals reports the values equal.
            If Not IsEquals(_ndfIndig, value) Then
                _ndfIndig = value
            End If
        End Set
    End Property
    '----------------------------------------------------------------------------------
    ' Calculation of NDF indicator
    '----------------------------------------------------------------------------------
    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        ' On écrit le functionName si Mode déboguage activé
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Update for CDC 2017
        _ndfIndig = dtoIndicateurs.nutrimentsEnCours.NDFIndig
        ' Calcul de la NDF
        If IsNothing(dtoIndicateurs.nutrimentsEnCours.NDF) Or IsNothing(dtoIndicateurs.nutrimentsEnCours.NDFDig) Then
            _ndf = 0
        ElseIf dtoIndicateurs.nutrimentsEnCours.NDF = 0 Then
            _ndf = 0
        Else
            ' NDFDig 30 and NDF 40 give 75; a missing value or an NDF of 0 yields 0 above to avoid
            ' dividing by zero.
            _ndf = dtoIndicateurs.nutrimentsEnCours.NDFDig / dtoIndicateurs.nutrimentsEnCours.NDF * 100
            ' Update CDC 2017 corrigé
            If (dtoIndicateurs.actionProficell And PUBLICATION_CDC_OPTIPHIBRE) Then
                ' SingleOrDefault returns Nothing when code 132 is absent and throws if it appears
                ' more than once. Values are changed in place on the shared lists, so each call of
                ' Calculer scales them again.
                Dim nutrimentCalcul As NutrimentCalcul = dtoIndicateurs.ListeNutrimentsCompleteEtapeEnCours.Where(Function(nutr) nutr.Code_nutriment = 132).Select(Function(nutr) nutr).SingleOrDefault
                If Not IsNothing(nutrimentCalcul) Then
                    If Val(nutrimentCalcul.Valeur) <> 0 Then
                        nutrimentCalcul.Valeur = nutrimentCalcul.Valeur * 1.1
                        ' Only the complete list's entry keeps its display value in step with the
                        ' scaled value.
                        nutrimentCalcul.ValeurAffichage = nutrimentCalcul.Valeur
                    End If
                End If
                Dim nutrimentCalcul2 As NutrimentCalcul = dtoIndicateurs.ListeNutrimentsEtapeEnCours.Where(Function(nutr) nutr.Code_nutriment = 132).Select(Function(nutr) nutr).SingleOrDefault
                If Not IsNothing(nutrimentCalcul2) Then
                    If Val(nutrimentCalcul2.Valeur) <> 0 Then
                        nutrimentCalcul2.Valeur = nutrimentCalcul2.Valeur * 1.1
                    End If
                End If
                ' Continuing the example, 75 becomes 82.5.
                _ndf = _ndf * 1.1
            End If

        End If
        ' dNDF is only recomputed under this application flag; otherwise it keeps its previous
        ' value. NDF 40 with NDFIndig 10 gives 0.75, a fraction rather than a percentage.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then

            If Val(dtoIndicateurs.nutrimentsEnCours.NDF) > 0 Then
                _dndf = (dtoIndicateurs.nutrimentsEnCours.NDF - dtoIndicateurs.nutrimentsEnCours.NDFIndig) / dtoIndicateurs.nutrimentsEnCours.NDF
            Else : _dndf = 0
            End If
        End If

    End Sub

End Class
