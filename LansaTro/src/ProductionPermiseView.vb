' Turns the current ration into display state for a reminder panel: visibility flags, label texts,
' a text colour and an enabled flag, all as plain properties for the view to read. Rafraichit
' stores the ration in rationEnCours, resets and then sets the visibilities from Code_production,
' and fills the texts by protein system. It ends by calling VerifierAffichageMessage, which reads
' that same stored ration to choose Couleur. Because of this shared field,
' VerifierAffichageMessage only works after Rafraichit has run at least once.
Imports System.Windows
Imports System.Windows.Media
Public Class ProductionPermiseView
    ''' <summary>
    ''' Written only by Rafraichit and read by both methods; it is Nothing until the first
    ''' Rafraichit call.
    ''' </summary>
    Private rationEnCours As Ration
    Public Property TextLaitUFL As String
    Public Property TextLaitPDIN As String
    Public Property TextLaitPDIE As String
    Public Property TextPL As String
    Public Property TextPV As String
    Public Property TextGMQ As String
    Public Property TextTB As String
    Public Property TextTP As String
    Public Property TextPoidsVeau As String
    ''' <summary>
    ''' Shows or hides the permitted-milk values. The MAT branch hides them with Hidden, which keeps
    ''' their layout space; the INRA branch uses Collapsed, which does not.
    ''' </summary>
    Public Property Affiche As Visibility
    Public Property AfficheRappel As Visibility
    Public Property AfficheMAT As Visibility
    Public Property AffichePDIN As Visibility
    Public Property AfficheVA As Visibility
    Public Property AfficheLait As Visibility
    Public Property AfficheGridPV As Visibility '« Poids Vif », n'apparaît qu'à partir de l'étape 3 et que s'il n'y a pas d'autre rappel sauf le lait.
    Public Property AfficheEntete As Visibility

    ''' <summary>
    ''' Rebuilt as a black brush on every check, then swapped for the "ColorRed" resource when the
    ''' check finds a mismatch.
    ''' </summary>
    Public Property Couleur As SolidColorBrush
    ''' <summary>
    ''' True only at step 4 outside comparison mode.
    ''' </summary>
    Public Property TxtEnabled As Boolean


    ''' <summary>
    ''' Rafraichit les rappels en haut à droite dans la liste des aliments
    ''' </summary>
    ''' <param name="newRation">Ration à afficher</param>
    Public Sub Rafraichit(newRation As Ration, Optional comparaison As Boolean = False)

        Call Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

        ' Stored first because VerifierAffichageMessage, called at the end, reads rationEnCours
        ' rather than newRation.
        rationEnCours = newRation

        ' These defaults are reset on every call, because the Select below only turns flags on, so
        ' flags left from a previous ration would otherwise stay set.
        AfficheRappel = Visibility.Visible
        AfficheVA = Visibility.Collapsed
        AfficheLait = Visibility.Collapsed
        AfficheGridPV = Visibility.Collapsed
        AfficheEntete = Visibility.Visible

        ' Growth codes such as 20 or 13 hide the header with Hidden, keeping its space, and show
        ' the live-weight grid. Dairy codes show the milk block as well. Code 31 adds the VA
        ' block. Any other code collapses the whole reminder.
        Select Case newRation.Code_production
            'PDIN Réduit Engraissement VA
            Case 31
                AfficheVA = Visibility.Visible
                'PDIN Réduit Engraissement JF, H, M, RM, génisse, taure, broutard, broutarde 
            Case 28, 26, 24, 52, 20, 22, 13, 41
                AfficheEntete = Visibility.Hidden
                AfficheGridPV = Visibility.Visible
                'Paramètres des pages inférieures qui ne sont pas dans la liste précédente (suppression du lait) 
            Case 2, 4, 3, 51, 6, 8, 53, 7, 10, 11, 12, 56
                AfficheLait = Visibility.Visible
                AfficheGridPV = Visibility.Visible
            Case Else
                AfficheRappel = Visibility.Collapsed
        End Select

        ' The CInt result is tested as a Boolean, so any nonzero SystemeProteique takes this
        ' branch and zero takes the INRA branch.
        If CInt(rationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique) Then
            AfficheMAT = Visibility.Visible
            AffichePDIN = Visibility.Collapsed
            ' "##0.#" keeps one decimal, so 23.46 becomes "23.5". Unlike the INRA branch, this
            ' text has no "UFL : " prefix and is set even below the 0.1 threshold.
            TextLaitUFL = Format(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL, "##0.#")
            If rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL < 0.1 Then
                Affiche = Visibility.Hidden
            Else
                Affiche = Visibility.Visible
            End If

            Dim PV As Single = newRation.CriteresViewModel.criteresProduction.PV
            Dim TB As Single = newRation.CriteresViewModel.criteresProduction.TB
            Dim TP As Single = newRation.CriteresViewModel.criteresProduction.TP
            Dim GMQ As Single = newRation.CriteresViewModel.criteresProduction.GMQ
            Dim MML As Single = newRation.CriteresViewModel.criteresProduction.MML
            ' The Single is converted implicitly to its string form.
            TextPL = newRation.CriteresViewModel.criteresProduction.PLRationDeBase
            Dim PL As Single = newRation.CriteresViewModel.criteresProduction.PLRationDeBase
            Dim Lait_UFL As Single = rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL
            ' Which labels appear, and whether the Sandibpro adjustment applies, depends on the
            ' production code. Only the three dairy case groups adjust TP and TB.
            Select Case rationEnCours.Code_production
                Case 2, 4, 3, 51
                    TextGMQ = TraitementChaines.Traduire("GMQ : ") & GMQ
                    TextTB = TraitementChaines.Traduire("TB : ") & TB
                    If rationEnCours.ActionCalculViewModel.ActionSandibpro = True Then
                        ' Sandibpro adds a fixed half point here, so TP 32 is shown as "TP :
                        ' 32.5".
                        TextTP = TraitementChaines.Traduire("TP : ") & (TP + 0.5)
                    Else
                        TextTP = TraitementChaines.Traduire("TP : ") & TP
                    End If
                    TextPV = TraitementChaines.Traduire("PV : ") & PV
                Case 6, 8, 53, 7
                    ' In this group the GMQ label carries MML instead.
                    TextGMQ = TraitementChaines.Traduire("MML : ") & MML
                    If rationEnCours.ActionCalculViewModel.ActionSandibpro = True Then
                        ' Sandibpro scales TP and TB by 2.5 % here, so TP 32 is shown as 32.8.
                        TextTP = TraitementChaines.Traduire("TP : ") & (TP * 1.025)
                        TextTB = TraitementChaines.Traduire("TB : ") & (TB * 1.025)
                    Else
                        TextTP = TraitementChaines.Traduire("TP : ") & TP
                        TextTB = TraitementChaines.Traduire("TB : ") & TB
                    End If
                    TextPV = TraitementChaines.Traduire("Poids vif : ") & PV
                Case 10, 11, 12, 56
                    TextGMQ = TraitementChaines.Traduire("GMQ : ") & GMQ
                    If rationEnCours.ActionCalculViewModel.ActionSandibpro = True Then
                        TextTP = TraitementChaines.Traduire("TP : ") & (TP * 1.025)
                        TextTB = TraitementChaines.Traduire("TB : ") & (TB * 1.025)
                    Else
                        TextTP = TraitementChaines.Traduire("TP : ") & TP
                        TextTB = TraitementChaines.Traduire("TB : ") & TB
                    End If
                    TextPV = TraitementChaines.Traduire("Poids vif : ") & PV
                Case 31
                    ' Each lookup takes the single criterion with that code: 3 for the cow's
                    ' weight, 14 for the calf's weight and 7 for GMQ. Its unit name is appended to
                    ' the shown value.
                    Dim unite = (From crit In rationEnCours.CriteresViewModel.ListeCalculCritere Where crit.Code_critere = 3 Select crit.CritereX).SingleOrDefault()
                    Dim uniteVeau = (From crit In rationEnCours.CriteresViewModel.ListeCalculCritere Where crit.Code_critere = 14 Select crit.CritereX).SingleOrDefault()
                    Dim uniteGMQ = (From crit In rationEnCours.CriteresViewModel.ListeCalculCritere Where crit.Code_critere = 7 Select crit.CritereX).SingleOrDefault()
                    '« Poids vif » est en kg de vache laitière
                    TextPV = TraitementChaines.Traduire("Poids vache : ") & PV & " " & unite.UniteX.NomTraduction
                    '« Poids veau » en kg et le « GMQ » en g/j pour la vache laitière.
                    TextPoidsVeau = TraitementChaines.Traduire("Poids veau : ") & newRation.CriteresViewModel.criteresProduction.PoidsVeau & " " & uniteVeau.UniteX.NomTraduction
                    TextGMQ = TraitementChaines.Traduire("GMQ vache : ") & newRation.CriteresViewModel.criteresProduction.GMQ & " " & uniteGMQ.UniteX.NomTraduction

                Case 13
                    ' As in case 31, the unit of criterion 3 follows PV, and the unit of criterion
                    ' 7 follows GMQ.
                    Dim uniteTP = (From crit In rationEnCours.CriteresViewModel.ListeCalculCritere Where crit.Code_critere = 3 Select crit.CritereX).SingleOrDefault()
                    Dim uniteGMQ = (From crit In rationEnCours.CriteresViewModel.ListeCalculCritere Where crit.Code_critere = 7 Select crit.CritereX).SingleOrDefault()

                    TextPV = TraitementChaines.Traduire("PV : ") & PV & " " & uniteTP.UniteX.NomTraduction
                    TextTB = TraitementChaines.Traduire("TB : ") & TB
                    TextTP = TraitementChaines.Traduire("TP : ") & TP
                    TextGMQ = TraitementChaines.Traduire("GMQ : ") & GMQ & " " & uniteGMQ.UniteX.NomTraduction
                ' Growth codes other than 13 land here, shown without units and without any
                ' Sandibpro adjustment.
                Case Else
                    TextPV = TraitementChaines.Traduire("PV : ") & PV
                    TextTB = TraitementChaines.Traduire("TB : ") & TB
                    TextTP = TraitementChaines.Traduire("TP : ") & TP
                    TextGMQ = TraitementChaines.Traduire("GMQ : ") & GMQ
            End Select

        Else 'Systeme INRA
            AfficheMAT = Visibility.Collapsed
            AffichePDIN = Visibility.Visible
            ' Below 0.1 the three milk texts are not rewritten, so they keep earlier values while
            ' collapsed.
            If rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL < 0.1 Then
                Affiche = Visibility.Collapsed
            Else
                Affiche = Visibility.Visible
                TextLaitUFL = TraitementChaines.Traduire("UFL : ") & Format(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL, "##0.#")
                TextLaitPDIN = TraitementChaines.Traduire("PDIN : ") & Format(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitPDIN, "##0.#")
                TextLaitPDIE = TraitementChaines.Traduire("PDIE : ") & Format(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitPDIE, "##0.#")

            End If
        End If

        ' With And, both operands are always evaluated. Any other step, or comparison mode,
        ' disables the text.
        If newRation.EtapeEnCours.Numero = 4 And comparaison = False Then
            TxtEnabled = True
        Else
            TxtEnabled = False
        End If

        ' The Boolean result is discarded here. The call is made so that it updates Couleur.
        VerifierAffichageMessage()


    End Sub

    ''' <summary>
    ''' Fonction qui doit retourner True s'il faut afficher le message de vérification.
    ''' </summary>
    Public Function VerifierAffichageMessage() As Boolean
        Call Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

        Dim BlnCorrespondaitOuiNon As Boolean = False
        ' Black is the default whenever no mismatch is found.
        Couleur = New SolidColorBrush(Colors.Black)

        ' The check runs only when Icownic is False. Otherwise the result stays False and the
        ' colour stays black.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic = False Then ' On affiche le message seulement si on n'est pas sur la version Ruminant
            Select Case rationEnCours.Code_production
                'Comparaison des UFL : écart relatif de plus de 10 % entre le lait UFL calculé et le lait de la ration de base
                Case 6, 8, 53, 7, 10, 11, 12, 56
                    Dim Lait_UFL As Single = rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL
                    Dim PL As Single = rationEnCours.CriteresViewModel.criteresProduction.PLRationDeBase

                    ' This is a relative gap. With PL 30 and Lait_UFL 26, 4/30 ≈ 0.13 > 0.1, so
                    ' the mismatch is flagged. With PL 0, Single division yields Infinity, which
                    ' is flagged, or NaN when both values are 0, which is not.
                    If (System.Math.Abs(PL - Lait_UFL) / PL) > 0.1 Then
                        BlnCorrespondaitOuiNon = True
                    End If
                Case 2, 3, 4, 51
                    Dim Lait_UFL As Single = rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL
                    Dim PL As Single = rationEnCours.CriteresViewModel.criteresProduction.PLRationDeBase

                    ' This is an absolute gap, so PL 30 against 27.5 (a gap of 2.5) is flagged,
                    ' while 28.5 is not.
                    If System.Math.Abs(PL - Lait_UFL) > 2 Then
                        BlnCorrespondaitOuiNon = True
                    End If
                Case 20
                    Dim GMQ_permise As Single = rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise
                    Dim GMQ As Single = rationEnCours.CriteresViewModel.criteresProduction.GMQ

                    ' GMQ 900 against a permitted 780 is a gap of 120, so it is flagged. Code 20
                    ' is the only growth code checked.
                    If System.Math.Abs(GMQ - GMQ_permise) > 100 Then
                        BlnCorrespondaitOuiNon = True
                    End If
            End Select
        End If

        If BlnCorrespondaitOuiNon Then
            ' FindResource returns Object, and it is assigned to the brush property by implicit
            ' conversion.
            Couleur = System.Windows.Application.Current.FindResource("ColorRed")
        End If

        ' The result is returned by assigning to the function name.
        VerifierAffichageMessage = BlnCorrespondaitOuiNon

    End Function
End Class
