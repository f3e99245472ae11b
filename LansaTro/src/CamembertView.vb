' Computes the display state of a dial gauge for one ration indicator: which gauge layout and
' images to use, the threshold labels, the angles of the threshold markers and of the needle, and
' which parts are visible. All of this is exposed as public properties and filled by a single call
' to Rafraichit. Rafraichit reads the ration and looks up the indicator's threshold equations. It
' evaluates them against the current calculation data, then converts both the thresholds and the
' indicator value into angles through the CalculeAngle functions. The layout depends on the
' indicator code and on the GestionInterfaces.ApplicationJalveLio.Icownic flag. Several label and
' value displays also depend on ADMINISTRATEUR.
Imports System.Windows

Public Class CamembertView
    ''' <summary>
    ''' These fields keep state from the most recent Rafraichit call. Because typeEnCours is a field
    ''' rather than a local, the previous call's layout and images are reused whenever an indicator
    ''' code matches no branch that assigns it. That happens for the empty Case lines, for unlisted
    ''' codes, and for an Icownic code 51 phase other than 0, 1 or 2.
    ''' </summary>
    Dim donneesEnCours As DonneesCalcul
    Dim typeEnCours As Declarations.TypeCamembert
    Dim codeIndicateur As Integer
    Dim CodeProduction As Integer
    ''' <summary>
    ''' Affiche is the overall visibility of the gauge. Rafraichit sets it Visible near the start
    ''' and collapses it on most paths that return False.
    ''' </summary>
    Public Property Affiche As Visibility
    Public Property ImageSource As String
    Public Property ImageImpression As String
    Public Property NomCamembert As String
    Public Property NomMin As String
    Public Property NomMax As String
    Public Property NomMax2 As String
    Public Property ValeurText As String
    ''' <summary>
    ''' Each Width/Height pair is written together as an angle a and 360 - a, so the two always sum
    ''' to 360; a marker angle of 45 gives 45 and 315. The Max2 pair is only written for the
    ''' CamembertMgrAgirChevres layout.
    ''' </summary>
    Public Property angleMinMaxWidth As Single
    Public Property angleMinMaxHeight As Single
    Public Property angleMaxMaxWidth As Single
    Public Property angleMaxMaxHeight As Single
    Public Property angleMax2MaxWidth As Single
    Public Property angleMax2MaxHeight As Single
    Public Property afficheValeur As Visibility
    Public Property afficheMin As Visibility
    Public Property afficheMax As Visibility
    Public Property afficheMax2 As Visibility
    ''' <summary>
    ''' This is the needle angle for the current value. Every final branch of Rafraichit assigns it
    ''' before its range test, so it holds the new angle even when the gauge ends up hidden.
    ''' </summary>
    Public Property angleAguille As Single
    Public Property aiguilleCaltalin As Visibility
    Public Property aiguilleIcownic As Visibility
    Public Property afficheCamembert As Visibility
    Public Property afficheCamembertRonde As Visibility
    Public Property afficheNom As Visibility
    Public Property afficheNomRonde As Visibility
    ''' <summary>
    ''' Returns True only when the gauge should be shown. Properties are assigned in stages, so on
    ''' an early False return the properties not yet reached keep their values from the previous
    ''' call.
    ''' </summary>
    Public Function Rafraichit(ByVal newDonnees As DonneesCalcul, ByVal newCodeIndicateur As Integer, ByVal newRation As Ration, ByVal detailRation As Boolean) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'changer dans camembertview qui dépend du code indicateur
        'methode display du camembert dans IndicateursDonnees pour changer les rayons
        Dim varMin As Single = 0
        Dim varMin2 As Single = 0
        Dim varMin3 As Single = 0
        Dim varMax As Single = 0
        Dim varMax2 As Single = 0
        Dim varMax3 As Single = 0

        Dim valeur As Single
        Dim valMin As Single
        Dim valMax As Single

        donneesEnCours = newDonnees
        codeIndicateur = newCodeIndicateur
        ' CodeProduction and codeRace come from the ration and, together with the phase, select
        ' the indicator definition further down.
        CodeProduction = newRation.Code_production

        Dim codeRace As Integer = newRation.Code_race

        ' Every visibility flag is reset to its default here, before any early exit, so parts
        ' collapsed by an earlier call do not stay collapsed. The branches below only change what
        ' differs from this default.
        Affiche = Visibility.Visible
        Me.aiguilleCaltalin = Visibility.Collapsed
        Me.aiguilleIcownic = Visibility.Collapsed
        Me.afficheCamembert = Visibility.Visible
        Me.afficheCamembertRonde = Visibility.Collapsed
        Me.afficheNomRonde = Visibility.Collapsed
        Me.afficheMin = Visibility.Visible
        Me.afficheMax = Visibility.Visible
        Me.afficheValeur = Visibility.Visible
        ' Exactly one of the two needle images is made visible, chosen by the application variant.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.aiguilleIcownic = Visibility.Visible
        Else
            Me.aiguilleCaltalin = Visibility.Visible
        End If
        Me.afficheNom = Visibility.Visible

        ' gestion des différents indicateurs
        Dim repIndic As String
        ' This test runs before any layout, lookup or equation work, so the type and image
        ' properties still hold the previous call's values when it returns.
        If donneesEnCours.Apports.MSTI = 0 Then ' pas de ration définie 
            Affiche = Visibility.Collapsed
            Return False
        End If
        ' repIndic names the image subfolder under REP_APPLI/Images: Indicateurs by default and
        ' Icownic for that variant. Codes 44, 51 and 52 write the Icownic folder directly.
        repIndic = "Indicateurs"
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            repIndic = "Icownic"
            ' In the Icownic variant each code group picks a gauge layout, a small on-screen image
            ' and a larger print image. Codes 44, 51 and 52 use the round gauge instead of the
            ' standard one, and show their round caption only when detailRation is False.
            Select Case codeIndicateur
                Case 1, 6, 12, 14, 47
                    typeEnCours = Declarations.TypeCamembert.Camembert3
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A9mini.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A9.png"
                Case 45
                    typeEnCours = Declarations.TypeCamembert.Camembert3
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A9mini.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A9.png"
                    Me.afficheNom = Visibility.Collapsed
                Case 2, 4, 5, 19, 48
                    typeEnCours = Declarations.TypeCamembert.Camembert2
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A3mini.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A3.png"
                Case 3, 22, 25
                    typeEnCours = Declarations.TypeCamembert.CamembertGR
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A8mini.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A8.png"
                Case 7, 35, 49, 50
                    typeEnCours = Declarations.TypeCamembert.CamembertMPI
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A6mini.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A6.png"
                Case 20
                    typeEnCours = Declarations.TypeCamembert.CamembertMgrAgir
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A5mini.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/JAUGE A5.png"
                Case 44 ' risque acidogène
                    typeEnCours = Declarations.TypeCamembert.CamembertRisqueAcidogene
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/Icownic/jauge 4mini.PNG"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/Icownic/jauge 4.PNG"
                    Me.afficheNom = Visibility.Collapsed
                    Me.afficheCamembert = Visibility.Collapsed
                    Me.afficheCamembertRonde = Visibility.Visible
                    If detailRation = False Then
                        Me.afficheNomRonde = Visibility.Visible
                    End If
                Case 52 ' synchronisé ruminale net
                    typeEnCours = Declarations.TypeCamembert.CamembertSynchroRuminale
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/Icownic/jauge 5mini.PNG"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/Icownic/jauge 5.PNG"
                    Me.afficheNom = Visibility.Collapsed
                    Me.afficheCamembert = Visibility.Collapsed
                    Me.afficheCamembertRonde = Visibility.Visible
                    If detailRation = False Then
                        Me.afficheNomRonde = Visibility.Visible
                    End If
                Case 51 ' bac net 
                    ' Val converts Code_phase to a number before matching phases 0, 1 and 2. Any
                    ' other phase assigns neither a layout nor images, although the round-gauge
                    ' flags below are still set.
                    Select Case Val(newRation.Code_phase)
                        Case 0  ' vache en tarissement
                            typeEnCours = Declarations.TypeCamembert.CamembertBACA
                            Me.ImageSource = Declarations.REP_APPLI + "/Images/Icownic/jauge 3mini.PNG"
                            Me.ImageImpression = Declarations.REP_APPLI + "/Images/Icownic/jauge 3.PNG"
                        Case 1  ' vache en lactation début
                            typeEnCours = Declarations.TypeCamembert.CamembertBACADebut
                            Me.ImageSource = Declarations.REP_APPLI + "/Images/Icownic/jauge 7mini.PNG"
                            Me.ImageImpression = Declarations.REP_APPLI + "/Images/Icownic/jauge 7.PNG"
                        Case 2  ' vache en velage
                            typeEnCours = Declarations.TypeCamembert.CamembertBACAVelage
                            Me.ImageSource = Declarations.REP_APPLI + "/Images/Icownic/jauge 6mini.PNG"
                            Me.ImageImpression = Declarations.REP_APPLI + "/Images/Icownic/jauge 6.PNG"
                    End Select
                    Me.afficheNom = Visibility.Collapsed
                    Me.afficheCamembert = Visibility.Collapsed
                    Me.afficheCamembertRonde = Visibility.Visible
                    If detailRation = False Then
                        Me.afficheNomRonde = Visibility.Visible
                    End If
                ' These codes are recognised but do nothing, so typeEnCours and the images stay as
                ' they were. The later lookup and angle steps then run with that earlier layout.
                Case 8
                Case 9
                Case 10
                Case 11
                Case 13
                Case 15
                Case 16
                Case 17
                Case 18
                Case 21
                Case 23
                Case 24
                Case 46
            End Select
        Else
            ' The non-Icownic variant has fewer layouts and no round gauge. For code 51 it
            ' compares Code_phase to 1 directly instead of going through Val.
            Select Case codeIndicateur
                Case 1, 6, 12, 14
                    typeEnCours = Declarations.TypeCamembert.Camembert3
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-01b_72ppp.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert0.png"
                Case 2, 4, 5, 19
                    typeEnCours = Declarations.TypeCamembert.Camembert2
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-03b_72ppp.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert1.png"
                Case 3, 22, 25
                    typeEnCours = Declarations.TypeCamembert.CamembertGR
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-04b_72ppp.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert2.png"
                Case 7, 35
                    typeEnCours = Declarations.TypeCamembert.CamembertMPI
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-02b_72ppp.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert3.png"
                Case 20, 23
                    typeEnCours = Declarations.TypeCamembert.CamembertMgrAgir
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-05b_72ppp.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert4.png"
                Case 21, 24
                    typeEnCours = Declarations.TypeCamembert.CamembertMgrAgirChevres
                    Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-06b_72ppp.png"
                    Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert5.png"
                Case 51
                    ' Phase 1 selects the dedicated layout. Every other phase falls back to the
                    ' three-sector layout with the same images as codes 1, 6, 12 and 14.
                    If newRation.Code_phase = 1 Then
                        typeEnCours = Declarations.TypeCamembert.CamembertDebutTarie
                        Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-07b_72ppp.png"
                        Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert6.png"
                    Else
                        typeEnCours = Declarations.TypeCamembert.Camembert3
                        Me.ImageSource = Declarations.REP_APPLI + "/Images/" & repIndic & "/graphique-01b_72ppp.png"
                        Me.ImageImpression = Declarations.REP_APPLI + "/Images/" & repIndic & "/Camembert0.png"
                    End If
                Case 8
                Case 9
                Case 10
                Case 11
                Case 13
                Case 15
                Case 16
                Case 17
                Case 18
            End Select
        End If

        ' Fetches the indicator definition for this production, breed, indicator and phase. It
        ' carries the six threshold equation strings, Min to Max3, and the linked Indicateur
        ' record.
        Dim hut = IndicateurProductionRepository.GetElement(CodeProduction, codeRace, codeIndicateur, newRation.Code_phase, -1)

        ' This exit returns False without collapsing Affiche, which is still Visible from the
        ' reset above.
        If IsNothing(hut) Then ' pas d'indicateur monté pour ce cas !!
            Return False
        End If
        ' The linked Indicateur is loaded on demand from db.Indicateur by matching code and stored
        ' back on the definition, so the query is skipped whenever the definition already carries
        ' it.
        If IsNothing(hut.IndicateurX) Then
            hut.IndicateurX = (From basedon In db.Indicateur
                             Where basedon.Code_indicateur = hut.Code_indicateur).FirstOrDefault
        End If
        Me.NomCamembert = (hut.IndicateurX.NomAffichage)

        ' calcul le min max du camembert dans le contexte de la ration
        donneesEnCours.RemplirVariableEquationIndicateurs(newRation.CorrectionViewModel.CorrectionsCalcul, newRation.CriteresViewModel.criteresProduction)
        ' The six threshold equations are evaluated in a fixed order: Min, Min2, Min3, Max, Max2,
        ' Max3. The Select below matches each result by the equation's position in that order.
        Dim equations As String() = New String() {hut.Min, hut.Min2, hut.Min3, hut.Max, hut.Max2, hut.Max3}
        For i As Integer = 0 To equations.Length - 1
            Dim Str As String = equations(i)
            ' The global ERREUR_EVAL is cleared before each equation. This method never reads it
            ' afterwards, and each result is stored whatever its value.
            ERREUR_EVAL = False
            Dim valeurEval = VariableEquationViewModel.EvalueEquation(Str, donneesEnCours.VariableEquationViewModel.ListeVariablesIndicateurs)
            Select Case i
                Case 0
                    varMin = valeurEval
                Case 1
                    varMin2 = valeurEval
                Case 2
                    varMin3 = valeurEval
                Case 3
                    varMax = valeurEval
                Case 4
                    varMax2 = valeurEval
                Case 5
                    varMax3 = valeurEval
            End Select
        Next

        ' Hidden by default for every layout; only CamembertMgrAgirChevres, which has a third
        ' label, turns it back on.
        Me.afficheMax2 = Visibility.Collapsed
        ' For each layout this sets the threshold labels and the angles of the min and max
        ' markers. Thresholds are passed from low to high (Min, Min2, Min3, Max3, Max2, Max, as
        ' far as the layout uses them), and the first argument is the value to place.
        Select Case typeEnCours
            Case Declarations.TypeCamembert.Camembert3
                ' The three-sector layout labels the inner thresholds Min3 and Max3, with decimals
                ' chosen by code. For Min3 = 2.456, code 12 shows 2.46, codes 14, 45, 49 and 50
                ' show 2.5, and code 6 shows 2. Other codes get the Single converted to text with
                ' no format.
                Select Case codeIndicateur
                    Case 12
                        ' nomMin and NomMin are the same property, since Visual Basic names are
                        ' not case-sensitive.
                        Me.nomMin = Format(Val(varMin3), "0.##")
                        Me.nomMax = Format(Val(varMax3), "0.##")
                    Case 14, 45, 49, 50 ' (IP)
                        Me.nomMin = Format(Val(varMin3), "0.#")
                        Me.nomMax = Format(Val(varMax3), "0.#")
                    Case 6
                        Me.nomMin = Format(Val(varMin3), "0")
                        Me.nomMax = Format(Val(varMax3), "0")
                    Case Else
                        Me.nomMin = varMin3
                        Me.nomMax = varMax3
                End Select '(IP)
                ' Each marker is placed by passing the threshold itself as the value, so it sits
                ' exactly where a needle at that threshold would point on the same scale.
                Dim angleMin = CalculeAngle3Secteurs(varMin3, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngle3Secteurs(varMax3, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            Case Declarations.TypeCamembert.Camembert2
                Me.nomMin = varMin2
                Me.nomMax = varMax2
                Dim angleMin = CalculeAngle2Secteurs(varMin2, varMin, varMin2, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngle2Secteurs(varMax2, varMin, varMin2, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            ' Only an upper threshold is marked here. The min label is hidden and no min angle is
            ' written, so the angleMinMax pair keeps its previous values.
            Case Declarations.TypeCamembert.CamembertGR ' (IP)
                Me.nomMax = varMax2
                Me.afficheMin = Visibility.Collapsed
                Dim angleMax = CalculeAngleGR(varMax2, varMin, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            Case Declarations.TypeCamembert.CamembertMPI
                ' Picks which thresholds serve as the two markers: code 7 uses Min3 and Max, while
                ' codes 35, 49 and 50 use Min2 and Min3.
                Select Case codeIndicateur
                    Case 7 ' MPI   HORS CAMEMBERT
                        valMin = varMin3
                        valMax = varMax
                    Case 35 '  Risque particules fines
                        valMin = varMin2
                        valMax = varMin3
                    Case 49, 50 ' SF et E ' Risque amidon
                        valMin = varMin2
                        valMax = varMin3
                    Case Else
                        Me.nomMin = varMin3
                        Me.nomMax = varMax3
                End Select '(IP)
                ' Labels get one decimal for codes 49 and 50 and none otherwise, so 12.46 shows as
                ' 12.5 or as 12.
                Select Case codeIndicateur
                    Case 49, 50 ' SF et E ' Risque amidon
                        Me.nomMin = Format(Val(valMin), "0.#")
                        Me.NomMax = Format(Val(valMax), "0.#")
                    Case Else
                        Me.nomMin = Format(Val(valMin), "0")
                        Me.NomMax = Format(Val(valMax), "0")
                End Select
                Dim angleMin = CalculeAngleIP(valMin, varMin, varMin2, varMin3, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleIP(valMax, varMin, varMin2, varMin3, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            ' Markers and labels both use Max3 and Max2. Val turns the Single into a Double, which
            ' the String properties receive as text.
            Case Declarations.TypeCamembert.CamembertMgrAgir
                Me.NomMin = Val(varMax3)
                Me.NomMax = Val(varMax2)
                Dim angleMin = CalculeAngleMgrAgir(varMax3, varMin, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleMgrAgir(varMax2, varMin, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            ' This is the only layout with three markers: Min2, Max3 and Max2. The third is drawn
            ' through the Max2 properties made visible here.
            Case Declarations.TypeCamembert.CamembertMgrAgirChevres
                Me.NomMin = Val(varMin2)
                Me.NomMax = Val(varMax3)
                Me.NomMax2 = Val(varMax2)
                Dim angleMin = CalculeAngleMgrAgirChevres(varMin2, varMin, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleMgrAgirChevres(varMax3, varMin, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
                Me.afficheMax2 = Visibility.Visible
                Dim angleMax2 = CalculeAngleMgrAgirChevres(varMax2, varMin, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMax2MaxWidth = angleMax2
                Me.angleMax2MaxHeight = 360 - angleMax2
            ' The round layouts set no labels here, so NomMin and NomMax keep earlier values. This
            ' one marks Min and Min2.
            Case Declarations.TypeCamembert.CamembertRisqueAcidogene
                Dim angleMin = CalculeAngleRisqueAcidogene(varMin, varMin, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleRisqueAcidogene(varMin2, varMin, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            ' Marks Min3 and Max3 on the seven-argument scale.
            Case Declarations.TypeCamembert.CamembertSynchroRuminale
                Dim angleMin = CalculeAngleSynchroRuminale(varMin3, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleSynchroRuminale(varMax3, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            ' Marks Min and Min2 on a scale built from Min, Min2, Max2 and Max.
            Case Declarations.TypeCamembert.CamembertBACA
                Dim angleMin = CalculeAngleBACA(varMin, varMin, varMin2, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleBACA(varMin2, varMin, varMin2, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            ' The lower marker is placed at Min3 and the upper marker at Max2.
            Case Declarations.TypeCamembert.CamembertBACADebut
                Dim angleMin = CalculeAngleBACADebut(varMin3, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleBACADebut(varMax2, varMin, varMin2, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            Case Declarations.TypeCamembert.CamembertBACAVelage
                Dim angleMin = CalculeAngleBACAVelage(varMin3, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleBACAVelage(varMax2, varMin, varMin2, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
            ' Labels Min3 and Max2, and places both markers with CalculeAngleBACACaltalin, the
            ' same function this layout uses for its needle.
            Case Declarations.TypeCamembert.CamembertDebutTarie
                Me.NomMin = Val(varMin3)
                Me.NomMax = Val(varMax2)
                Dim angleMin = CalculeAngleBACACaltalin(varMin3, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
                Me.angleMinMaxWidth = angleMin
                Me.angleMinMaxHeight = 360 - angleMin
                Dim angleMax = CalculeAngleBACACaltalin(varMax2, varMin, varMin2, varMin2, varMax3, varMax2, varMax, 0)
                Me.angleMaxMaxWidth = angleMax
                Me.angleMaxMaxHeight = 360 - angleMax
        End Select
        ' Codes 14, 52 and 44 show their threshold labels only to an administrator. This runs
        ' after the layout step, so it overrides any label visibility set there.
        If (codeIndicateur = 14 Or codeIndicateur = 52 Or codeIndicateur = 44) And ADMINISTRATEUR = False Then
            Me.afficheMin = Visibility.Collapsed
            Me.afficheMax = Visibility.Collapsed
        End If

        ' The needle value is obtained separately from the thresholds, from the indicator code and
        ' the current data.
        valeur = IndicateursDonneesViewModel.RenvoieValeurCamambert(codeIndicateur, donneesEnCours)
        ' Codes 5, 12, 19, 45, 49 and 50 show one decimal, so 7.26 reads 7.3. Codes 14 and 52 show
        ' a value only to administrators, and codes 44 and 51 only to administrators or outside
        ' Icownic. Any other code is rounded to a whole number. When the value is hidden,
        ' ValeurText is left unchanged.
        Select Case codeIndicateur
            Case 5
                Me.ValeurText = Format(valeur, "0.#")
            Case 12, 45, 49, 50 '(IP)
                Me.ValeurText = Format(valeur, "0.#")
            Case 14, 52
                If ADMINISTRATEUR Then
                    Me.ValeurText = Format(valeur, "0.#")
                    Me.afficheValeur = Visibility.Visible
                Else
                    Me.afficheValeur = Visibility.Collapsed
                End If
            ' Code 19 always hides both threshold labels, administrator or not.
            Case 19
                Me.ValeurText = Format(valeur, "0.#")
                Me.afficheMin = Visibility.Collapsed
                Me.afficheMax = Visibility.Collapsed
            Case 44, 51
                If ADMINISTRATEUR Or (GestionInterfaces.ApplicationJalveLio.Icownic = False) Then
                    ' Code 51 shows a whole number and code 44 shows three decimals, so 0.12345
                    ' reads 0 for code 51 and 0.123 for code 44.
                    If codeIndicateur = 51 Then
                        Me.ValeurText = Format(valeur, "0")
                    Else
                        If codeIndicateur = 44 Then
                            Me.ValeurText = Format(valeur, "0.###")
                        Else
                            Me.ValeurText = Format(valeur, "0.#")
                        End If
                    End If
                    Me.afficheValeur = Visibility.Visible
                Else
                    Me.afficheValeur = Visibility.Collapsed
                End If
            Case Else
                Me.ValeurText = Format(valeur, "0")
        End Select

        ' The needle uses the same angle function and threshold list as the chosen layout's
        ' markers, with the indicator value as the first argument.
        Dim angle As Single
        Select Case typeEnCours
            Case Declarations.TypeCamembert.Camembert3
                angle = CalculeAngle3Secteurs(valeur, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.Camembert2
                angle = CalculeAngle2Secteurs(valeur, varMin, varMin2, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertGR ' (IP)
                angle = CalculeAngleGR(valeur, varMin, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertMPI
                angle = CalculeAngleIP(valeur, varMin, varMin2, varMin3, varMax, 0)
            Case Declarations.TypeCamembert.CamembertMgrAgir
                angle = CalculeAngleMgrAgir(valeur, varMin, varMax3, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertMgrAgirChevres
                angle = CalculeAngleMgrAgirChevres(valeur, varMin, varMin2, varMax3, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertRisqueAcidogene
                angle = CalculeAngleRisqueAcidogene(valeur, varMin, varMin2, varMax3, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertBACA
                angle = CalculeAngleBACA(valeur, varMin, varMin2, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertBACADebut
                angle = CalculeAngleBACADebut(valeur, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertBACAVelage
                angle = CalculeAngleBACAVelage(valeur, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertDebutTarie
                angle = CalculeAngleBACACaltalin(valeur, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
            Case Declarations.TypeCamembert.CamembertSynchroRuminale
                angle = CalculeAngleSynchroRuminale(valeur, varMin, varMin2, varMin3, varMax3, varMax2, varMax, 0)
        End Select

        Select Case typeEnCours
            ' For the round BACA layouts of phases 1 and 2, the visible arc wraps through 0/360.
            ' Angles from 190 to 350 inclusive fall in the blank part and hide the gauge, as does
            ' a negative angle. For example, 355 is shown and 200 is hidden.
            Case Declarations.TypeCamembert.CamembertBACADebut, Declarations.TypeCamembert.CamembertBACAVelage
                'doit mettre la variable globale de l'angle pour dans XAML de la valeur
                Me.angleAguille = angle
                'doit cacher écran si valeur hors du camembert ou ajustement négatif
                If angle < 0 Or (angle >= 190 And angle <= 350) Then Me.Affiche = Visibility.Collapsed : Return False
                Me.Affiche = Visibility.Visible : Return True
            ' These round layouts use the same wrapped range, but a value of zero or below also
            ' hides the gauge whatever the angle.
            Case Declarations.TypeCamembert.CamembertBACA, Declarations.TypeCamembert.CamembertRisqueAcidogene, Declarations.TypeCamembert.CamembertSynchroRuminale
                'doit mettre la variable globale de l'angle pour dans XAML de la valeur
                Me.angleAguille = angle
                'doit cacher écran si valeur hors du camembert ou ajustement négatif
                If angle < 0 Or (angle >= 190 And angle <= 350) Or valeur <= 0 Then Me.Affiche = Visibility.Collapsed : Return False
                Me.Affiche = Visibility.Visible : Return True
            ' On half-dial layouts the needle must fall strictly between 0 and 180. A value of
            ' zero or below then hides the gauge, except for code 51. With angle 90 and value 0,
            ' code 51 returns True while code 5 returns False.
            Case Else
                'doit mettre la variable globale de l'angle pour dans XAML de la valeur
                Me.angleAguille = angle
                'doit cacher écran si valeur hors du camembert ou ajustement négatif
                If angle <= 0 Or angle >= 180 Then Me.Affiche = Visibility.Collapsed : Return False
                If valeur <= 0 Then
                    If codeIndicateur = 51 Then
                        Me.Affiche = Visibility.Visible : Return True
                    Else
                        Me.Affiche = Visibility.Collapsed : Return False
                    End If
                Else
                    Me.Affiche = Visibility.Visible : Return True
                End If
        End Select
    End Function
End Class
