Imports System.Windows

''' <summary>
''' Holds the texts, image path and visibility flags for one ration's production indicator, all
''' filled in by Rafraichit from the ration's production code and its calculated data.
''' </summary>
Public Class ProductionPermiseIcownicView
    ''' <summary>
    ''' Set on each Rafraichit call, then read for the current step (its data and its number) and
    ''' for the production criteria that give the objective.
    ''' </summary>
    Private rationEnCours As Ration ''ration en cours
    Public Sub New()
        ' Editing stays off until Rafraichit reaches a case that enables it.
        Modifiable = False
    End Sub
    ''' <summary>
    ''' Maps a production code to an image path under REP_APPLI, with several codes sharing one
    ''' image; for example, 7 and 53 both give chevre.png.
    ''' </summary>
    Public Shared Function RenvoieImageByCodeProduction(codeProduction As Integer) As Object
        Select Case codeProduction
            Case 2, 3, 4, 51
                Return REP_APPLI & "/Images/IndicateursIcownic/VL.png"
            Case 1
                Return REP_APPLI & "/Images/IndicateursIcownic/VL.png"
            Case 6, 7, 8, 53
                Return REP_APPLI & "/Images/IndicateursIcownic/chevre.png"
            Case 5
                Return REP_APPLI & "/Images/IndicateursIcownic/chevre.png"
            Case 10, 11, 12, 56
                Return REP_APPLI & "/Images/IndicateursIcownic/agneau.png"
            Case 9
                Return REP_APPLI & "/Images/IndicateursIcownic/agneau.png"
            Case 13 'a retravailler
                Return REP_APPLI & "/Images/IndicateursIcownic/veau.png"
            Case 20, 22, 24, 26, 28, 52
                Return REP_APPLI & "/Images/IndicateursIcownic/BE.png"
            Case 30
                Return REP_APPLI & "/Images/IndicateursIcownic/vache+veau.png"
            Case 31
                Return REP_APPLI & "/Images/IndicateursIcownic/vache+veau.png"
            Case 40
                Return REP_APPLI & "/Images/IndicateursIcownic/mouton agneau.png"
            Case 41
                Return REP_APPLI & "/Images/IndicateursIcownic/mouton agneau.png"
        End Select
        ' Any code not listed above, such as 14, gets no image path.
        Return ""
    End Function
    Public Property ValeurPerformance As String

    Public Property ValeurObjectif As String
    Public Property Affiche As Visibility

    Public Property AfficheEntete As Visibility

    Public Property AffichePerformance As Visibility
    Public Property AfficheGMQPetit As Visibility


    ''' <summary>
    ''' Resets the main flags, picks the image, then fills the texts per production code; a code
    ''' whose case is empty (1, 5, 9, 13, 30, 40) keeps the panels collapsed and leaves Modifiable
    ''' as it was.
    ''' </summary>
    Public Sub Rafraichit(newRation As Ration, Optional donneesCalcul As DonneesCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        rationEnCours = newRation
        ' Without explicit data, the indicators come from the ration's current step.
        If IsNothing(donneesCalcul) Then
            donneesCalcul = rationEnCours.EtapeEnCours.Donnees
        End If
        ' These resets run before the Select so that only the matching case can make parts visible
        ' again.
        Affiche = Visibility.Collapsed
        AfficheEntete = Visibility.Collapsed
        AffichePerformance = Visibility.Collapsed
        ImageSource = RenvoieImageByCodeProduction(newRation.Code_production)

        Select Case newRation.Code_production
            Case 2, 4, 3, 51
                ' Only the value needs LaitUFL above 0.1; the header and the performance block are
                ' shown even when it is not.
                If donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL > 0.1 Then
                    Affiche = Visibility.Visible
                    ValeurPerformance = Arrondi(donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL) & " " & Traduire("L")
                End If
                AffichePerformance = Visibility.Visible
                AfficheEntete = Visibility.Visible
                ' Codes 2, 3, 4 and 51 take their objective from PLRationDeBase, while the goat
                ' and lamb groups below use PL.
                ValeurObjectif = rationEnCours.CriteresViewModel.criteresProduction.PLRationDeBase
                Modifiable = True
            Case 1
            Case 6, 8, 53, 7
                If donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL > 0.1 Then
                    Affiche = Visibility.Visible
                    ValeurPerformance = Arrondi(donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL) & " " & Traduire("L")
                End If
                AffichePerformance = Visibility.Visible
                AfficheEntete = Visibility.Visible
                ValeurObjectif = rationEnCours.CriteresViewModel.criteresProduction.PL
                Modifiable = True
            Case 5
            Case 10, 11, 12, 56
                If donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL > 0.1 Then
                    Affiche = Visibility.Visible
                    ValeurPerformance = Arrondi(donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL) & " " & Traduire("L")
                End If
                AffichePerformance = Visibility.Visible
                ValeurObjectif = rationEnCours.CriteresViewModel.criteresProduction.PL
                AfficheEntete = Visibility.Visible
                Modifiable = True
            Case 9
            Case 13 ''a revoir en détail
            Case 28, 26, 24, 52, 20, 22
                ' For these codes the performance is GMQPermise, above 0.1, and the translated
                ' unit is added with no space before it.
                If donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise > 0.1 Then
                    Affiche = Visibility.Visible
                    ValeurPerformance = Arrondi(donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise) &
                                        Traduire("g GMQ/j")
                End If
                AffichePerformance = Visibility.Visible
                AfficheEntete = Visibility.Visible
                ValeurObjectif = rationEnCours.CriteresViewModel.criteresProduction.GMQ
                Modifiable = True
            Case 30
            Case 31
                ' The calf GMQ line only becomes visible for a positive GMQVeau, but its name and
                ' value are set either way; with "##0", 812.6 is shown as 813.
                If donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQVeau > 0 Then
                    AfficheGMQPetit = Visibility.Visible
                End If
                NomGMQPetit = "GMQ du veau"
                ValeurGMQPetit = Format(donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQVeau, "##0") &
                                 Traduire(" g")
            Case 40
            Case 41
                If donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQAgneau > 0 Then
                    AfficheGMQPetit = Visibility.Visible
                End If
                NomGMQPetit = "GMQ agneau"
                ' Shows a band of 15 g on each side, floored at zero; GMQAgneau 10 gives min 0 and
                ' max 25, so the text reads "de 0 à 25" with the translated unit.
                Dim min As Single = Math.Max(0, donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQAgneau - 15)
                Dim max As Single = donneesCalcul.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQAgneau + 15
                ValeurGMQPetit = Traduire("de ") & Format(min, "##0") & " à " & Format(max, "##0") &
                                 Traduire(" g/j")
        End Select
        ' Step 4.5 is read-only whatever the production case enabled above.
        If rationEnCours.EtapeEnCours.Numero = 4.5 Then
            Modifiable = False
        End If
    End Sub

    ''' <summary>
    ''' Receives the path from RenvoieImageByCodeProduction, which is returned as Object.
    ''' </summary>
    Public Property ImageSource As String

    Public Property NomGMQPetit As String

    Public Property ValeurGMQPetit As String

    ''' <summary>
    ''' True only after a case that sets an objective, and forced back to False at step 4.5.
    ''' </summary>
    Public Property Modifiable As Boolean
End Class
