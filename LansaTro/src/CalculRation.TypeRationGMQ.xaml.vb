' Drives the growth-rate (GMQ) and ration-type parts of the ration calculation page: which
' illustrative images and warnings show, how the ration-type choice changes the production
' criteria grid, and how the GMQ list is built and applied. Every method reads and writes the
' shared RationEnCours, and its ChargementCalcul flag separates restoring a saved calculation from
' live user edits. MisAJourAffichageImages refreshes the ration-type panel before it reads
' selector visibility. Changes to ration type or GMQ end in RechargerPeriodeEngraissement, so the
' fattening period follows the new criteria.
Imports System.Data.Linq.SqlClient
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CalculRation
    Inherits System.Windows.Controls.Page

    Private Sub MisAJourAffichageImages()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Every image and warning is collapsed first, so the branches below only need to turn on
        ' what applies. An early exit then leaves nothing visible from an earlier production code.
        Me.grpImagesJB.Visibility = Windows.Visibility.Collapsed
        Me.imgChevrettes.Visibility = Windows.Visibility.Collapsed
        Me.imgPVJB.Visibility = Windows.Visibility.Collapsed
        Me.imgRecommendationGMQ.Visibility = Windows.Visibility.Collapsed
        Me.imgRecommendationGMQ2019.Visibility = Windows.Visibility.Collapsed
        Me.txtAvertissementBovins.Visibility = Windows.Visibility.Collapsed
        Me.txtAvertissementVL.Visibility = Windows.Visibility.Collapsed
        Me.imgCI1.Visibility = Windows.Visibility.Collapsed
        Me.imgCI1Icownic.Visibility = Windows.Visibility.Collapsed
        Me.imgCI1IcownicEn.Visibility = Windows.Visibility.Collapsed

        ' This must run before the test below, because that test reads the visibility of the
        ' ration-type panels, which this call may change.
        Me.RafraichitTypeRation()

        ' Images only show once each visible selector (level, breed, dairy ration type) has a
        ' selection. A collapsed selector counts as satisfied. Or and And here evaluate both
        ' sides, but every operand is a plain property read.
        If (Me.stkChoixNiveau.Visibility = Windows.Visibility.Collapsed Or (Me.stkChoixNiveau.Visibility = Windows.Visibility.Visible AndAlso Not IsNothing(Me.cboNiveau.SelectedItem))) And (Me.stkChoixRace.Visibility = Windows.Visibility.Collapsed Or (Me.stkChoixRace.Visibility = Windows.Visibility.Visible AndAlso Not IsNothing(Me.cboRace.SelectedItem))) And (Me.stkTypeRationVL.Visibility = Windows.Visibility.Collapsed Or (Me.stkTypeRationVL.Visibility = Windows.Visibility.Visible AndAlso Not IsNothing(Me.cboTypeRationVL.SelectedItem))) Then
            If Me.RationEnCours.Code_production <> 0 Then
                If (Me.stkGMQ.Visibility = Windows.Visibility.Collapsed Or Not IsNothing(Me.cboGMQ.SelectedItem)) And (Me.stkTypeRation.Visibility = Windows.Visibility.Collapsed Or Not IsNothing(Me.cboTypeRation.SelectedItem)) Then
                    ' Select Case runs only the first Case that matches. Code 20 therefore takes
                    ' the first branch and never reaches the list below.
                    Select Case Me.RationEnCours.Code_production
                        Case 20
                            'Image JB
                            Me.grpImagesJB.Visibility = Windows.Visibility.Visible
                            Me.imgPVJB.Visibility = Windows.Visibility.Visible

                            ' With both publication flags true, the 2019 image is shown here and
                            ' then collapsed at the next test, so neither recommendation image is
                            ' visible. With only the 2018 flag true, the 2019 image stays visible.
                            If PUBLICATION_CDC_NOV_2018 = True Then
                                Me.imgRecommendationGMQ2019.Visibility = Windows.Visibility.Visible
                            Else
                                Me.imgRecommendationGMQ.Visibility = Windows.Visibility.Visible
                            End If

                            If PUBLICATION_CDC_OCT_2019 = True Then
                                Me.imgRecommendationGMQ2019.Visibility = Windows.Visibility.Collapsed
                            End If

                            Me.txtAvertissementBovins.Visibility = Windows.Visibility.Visible
                        Case 20, 28, 26, 24, 52, 22
                            Me.txtAvertissementBovins.Visibility = Windows.Visibility.Visible
                        Case 2, 3, 4
                            Me.txtAvertissementVL.Visibility = Windows.Visibility.Visible

                            ' Only code 3 gets the extra image, chosen between three variants.
                            ' Under Icownic the English variant is used when LANGUE_ABBR is "EN"
                            ' and the other variant for any other language. Outside Icownic the
                            ' plain image is used.
                            If Me.RationEnCours.Code_production = 3 Then
                                '[ICONBOV-6]
                                'modif 18/01/2018
                                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                                    If LANGUE_ABBR = "EN" Then
                                        Me.imgCI1IcownicEn.Visibility = Windows.Visibility.Visible
                                    Else
                                        Me.imgCI1Icownic.Visibility = Windows.Visibility.Visible
                                    End If
                                Else
                                    Me.imgCI1.Visibility = Windows.Visibility.Visible
                                End If
                            End If
                        Case 55
                            Me.imgChevrettes.Visibility = Windows.Visibility.Visible
                    End Select
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles a ration-type selection. It is also called with no sender, in which case only the
    ''' first block below runs.
    ''' </summary>
    Sub TypeRationChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Outside production codes 20, 26 and 52, the driving-type criterion (code 3) is made
        ' visible again, whatever the sender. ItemsSource is reassigned so the grid shows the new
        ' visibility. SingleOrDefault throws if the list holds more than one criterion with code
        ' 3.
        If Me.RationEnCours.Code_production <> 20 And Me.RationEnCours.Code_production <> 26 And Me.RationEnCours.Code_production <> 52 Then
            Dim ListeCriteresConduites = Me.RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(crit) crit.Code_critere = 3).Select(Function(crit) crit)
            Dim CritTypeConduite As CalculCritere = ListeCriteresConduites.SingleOrDefault
            If Not IsNothing(CritTypeConduite) Then
                CritTypeConduite.Etat.Visible = Visibility.Visible
                Me.dgCriteresProduction.ItemsSource = Me.RationEnCours.CriteresViewModel.ListeCalculCritere
            End If
        End If

        ' CType to ComboBox throws for any other sender type, so callers must pass a ComboBox or
        ' Nothing.
        If Not IsNothing(sender) Then
            If Not IsNothing(CType(sender, ComboBox)) Then
                ' When the combo sits in a grid row, only the row for criterion 19 may go on. Rows
                ' for other criteria, and any other DataContext, leave at once. A combo with no
                ' DataContext passes through.
                If Not IsNothing(sender.DataContext) Then
                    If TypeOf sender.DataContext Is CalculCritere Then
                        If CType(sender.DataContext, CalculCritere).Code_critere <> 19 Then
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                End If

                If Not IsNothing(CType(sender, ComboBox).SelectedItem) Then
                    Dim ListeCriteresConduites = Me.RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(crit) crit.Code_critere = 3).Select(Function(crit) crit)
                    Dim CritTypeConduite As CalculCritere = ListeCriteresConduites.SingleOrDefault

                    Dim ListeCriteresConduitesBiPhase = Me.RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(crit) crit.Code_critere = 19).Select(Function(crit) crit)
                    Dim CritConduiteBiPhase As CalculCritere = ListeCriteresConduitesBiPhase.SingleOrDefault
                    If Not IsNothing(CritTypeConduite) Then
                        ' Item code 1 shows the driving-type criterion and code 2 hides it. Other
                        ' codes change nothing, but the grid is still rebound below.
                        Select Case CType(sender, ComboBox).SelectedItem.Code
                            Case 1
                                CritTypeConduite.Etat.Visible = Visibility.Visible
                            Case 2
                                CritTypeConduite.Etat.Visible = Visibility.Collapsed
                                Dim TexteAvertissement As String = TraitementChaines.Traduire("Le poids vif de l'animal est calculé automatiquement.", False, False, "")
                                TexteAvertissement += vbCr
                                TexteAvertissement += TraitementChaines.Traduire("Il est nécessaire de renseigner le poids d'entrée, le rendement et le poids carcasse dans les critères économiques.", False, False, "")
                                TexteAvertissement += vbCr
                                TexteAvertissement += vbCr
                                TexteAvertissement += TraitementChaines.Traduire("Le GMQ que vous saisissez correspond au GMQ de la bande.", False, False, "")
                                ' The warning pops up only for a live edit, not while loading.
                                ' Criterion 19 must exist with TypeRationDisponible set, and the
                                ' correction model must report no driving criteria. Any exception
                                ' from the message box is swallowed, so a display failure cannot
                                ' stop the bi-phase update below.
                                If Me.RationEnCours.ChargementCalcul = False AndAlso Not IsNothing(CritConduiteBiPhase) AndAlso CritConduiteBiPhase.TypeRationDisponible = True AndAlso Me.RationEnCours.CorrectionViewModel.IsCriteresConduites() = False Then
                                    Try
                                        FunctionsApplication.MsgBox(TexteAvertissement, MsgBoxStyle.OkOnly, Nothing)
                                    Catch ex As Exception
                                    End Try
                                End If
                        End Select
                        Me.dgCriteresProduction.ItemsSource = Me.RationEnCours.CriteresViewModel.ListeCalculCritere
                    End If
                End If

                ' This runs even when nothing is selected. The bi-phase flag comes straight from
                ' criterion 19: a value of 1 gives single phase, any other value gives bi-phase,
                ' and a missing criterion counts as single phase.
                Dim ListeCriteresConduitesBiPhase2 = Me.RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(crit) crit.Code_critere = 19).Select(Function(crit) crit)
                Dim CritConduiteBiPhase2 As CalculCritere = ListeCriteresConduitesBiPhase2.SingleOrDefault
                If Not IsNothing(CritConduiteBiPhase2) Then
                    If CritConduiteBiPhase2.Valeur = 1 Then
                        Me.RationEnCours.RationBiPhase = False
                    Else
                        Me.RationEnCours.RationBiPhase = True
                    End If
                Else
                    Me.RationEnCours.RationBiPhase = False
                End If
                Me.RechargerPeriodeEngraissement()
            End If
        End If

    End Sub

    ''' <summary>
    ''' All three GMQ panels start collapsed. They only reappear when every nested condition holds:
    ''' the 2018 publication flag, workshop code 3, production 20 (or the 2019 flag off), a criteria
    ''' list, and a reference GMQ. stkGMQBande is never shown here.
    ''' </summary>
    Private Sub RafraichitGMQ()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Me.stkGMQ.Visibility = Windows.Visibility.Collapsed
        Me.stkGMQBande.Visibility = Windows.Visibility.Collapsed
        Me.stkTypeRation.Visibility = Windows.Visibility.Collapsed

        If PUBLICATION_CDC_NOV_2018 Then
            'modif 15/05/2018 n'afficher le choix type de croissance que pendant la période d'engraissement des bovins adultes
            If Not IsNothing(RationEnCours.CodeAtelier) Then
                If RationEnCours.CodeAtelier = 3 Then
                    If (RationEnCours.Code_production = 20 Or PUBLICATION_CDC_OCT_2019 = False) Then
                        If Not IsNothing(RationEnCours.CriteresViewModel.ListeCalculCritere) Then
                            If Not IsNothing(RationEnCours.CriteresViewModel.GMQRef) Then
                                Me.stkGMQ.Visibility = Windows.Visibility.Visible
                                ' Under Icownic the ration-type choice is hidden and forced to its
                                ' first entry. This keeps the image test in
                                ' MisAJourAffichageImages from waiting on a selection the user
                                ' cannot make.
                                If GestionInterfaces.ApplicationJalveLio.Icownic = True Then
                                    Me.stkTypeRation.Visibility = Windows.Visibility.Collapsed
                                    Me.cboTypeRation.SelectedIndex = 0
                                Else
                                    Me.stkTypeRation.Visibility = Windows.Visibility.Visible
                                End If

                                Dim ListeGMQ As New List(Of Integer)
                                ' Five choices centred on the reference, 100 apart. For example,
                                ' GMQRef 1200 gives 1000, 1100, 1200, 1300 and 1400.
                                For i As Integer = -200 To 200 Step 100
                                    ListeGMQ.Add(Val(RationEnCours.CriteresViewModel.GMQRef + i))
                                Next
                                Me.RationEnCours.CriteresViewModel.ListeGMQ = ListeGMQ
                                Me.cboGMQ.ItemsSource = Me.RationEnCours.CriteresViewModel.ListeGMQ
                                ' A missing or zero band GMQ gets a default. While loading, the
                                ' stored criterion 7 value is tried first, then the reference. For
                                ' a live change the reference is used directly.
                                If IsNothing(RationEnCours.GMQ_bande) OrElse RationEnCours.GMQ_bande = 0 Then
                                    If Me.RationEnCours.ChargementCalcul = True Then
                                        Me.RationEnCours.GMQ_bande = Me.RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(source) source.Code_critere = 7).Select(Function(source) source.Valeur).SingleOrDefault
                                        If IsNothing(RationEnCours.GMQ_bande) OrElse RationEnCours.GMQ_bande = 0 Then
                                            Me.RationEnCours.GMQ_bande = Me.RationEnCours.CriteresViewModel.GMQRef
                                        End If
                                    Else
                                        Me.RationEnCours.GMQ_bande = Me.RationEnCours.CriteresViewModel.GMQRef
                                    End If
                                End If

                                ' The selection is set only while loading, so the guard in
                                ' CboGMQSelectionChanged ignores the events it raises. The loops
                                ' do not stop at a match, so the last equal item wins. If the band
                                ' GMQ is not one of the five choices, the reference value is
                                ' selected instead.
                                If Me.RationEnCours.ChargementCalcul = True Then
                                    For Each item In Me.cboGMQ.ItemsSource
                                        If Val(item) = Val(Me.RationEnCours.GMQ_bande) Then
                                            Me.cboGMQ.SelectedItem = item
                                        End If
                                    Next
                                    If IsNothing(Me.cboGMQ.SelectedItem) Then
                                        For Each item In Me.cboGMQ.ItemsSource
                                            If Val(item) = Val(Me.RationEnCours.CriteresViewModel.GMQRef) Then
                                                Me.cboGMQ.SelectedItem = item
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Ignored while ChargementCalcul is set, so restoring a calculation does not overwrite the
    ''' stored criterion 7 or band GMQ.
    ''' </summary>
    Private Sub CboGMQSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboGMQ.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If Me.RationEnCours.ChargementCalcul = False Then
            Dim gmq = Me.RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(source) source.Code_critere = 7).Select(Function(source) source).SingleOrDefault
            ' Criterion 7 stores the chosen value plus 150, while the band GMQ keeps the chosen
            ' value itself. For example, choosing 1100 stores 1250 in criterion 7 and 1100 as
            ' GMQ_bande.
            If Not IsNothing(gmq) AndAlso Val(cboGMQ.SelectedValue) > 0 Then gmq.Valeur = cboGMQ.SelectedValue + 150
            If Not IsNothing(cboGMQ.SelectedValue) AndAlso cboGMQ.SelectedValue > 0 Then
                Me.RationEnCours.GMQ_bande = Val(cboGMQ.SelectedValue)
            End If

            ' Reloading runs on every live change, even when the selection is empty or zero and
            ' nothing above was updated.
            Me.RechargerPeriodeEngraissement()
        End If
    End Sub

End Class
