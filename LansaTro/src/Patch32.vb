' Recomputes stored calculs and writes their results back through the shared db context, as patch
' number 32 run with a background worker. GetWorkerMaximum must run first: it keeps only method-1
' calculs with no CalculLigneIndicateurEconomique row in ListeCalculs, asks the user to confirm,
' and returns the count or 0. WorkerDoWork then walks that same list. For each entry it copies the
' calcul into a Ration, switches the global CODE_TECHNICIEN_BASE and CODE_REGION_BASE to the
' calcul's owner, replays the ration's steps, and replaces the owner's indicator, economic line,
' apport/besoin and nutrient rows. Declining the prompt or cancelling the worker sets the global
' PATCH_32_ABANDONNE, after which GetWorkerMaximum returns 0 without querying or asking.
Imports System.ComponentModel
Imports System.Reflection

Public Class Patch32
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 32
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Remplissage des tables CALCUL_LIGNE_INDICATEUR_ECONOMIQUE et CALCUL_APPORT_BESOIN"
    End Function

    ''' <summary>
    ''' True makes the work run through WorkerDoWork with a BackgroundWorker instead of inside
    ''' AppliquerPatch.
    ''' </summary>
    Public Overrides Function IsPatchWithWorker() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Filled by GetWorkerMaximum and read by WorkerDoWork. When it is Nothing or empty at that
    ''' point, WorkerDoWork processes nothing.
    ''' </summary>
    Public Property ListeCalculs As List(Of Calcul)

    Public Overrides Function GetWorkerMaximum() As Integer
        ' Once the flag is set by a No answer or a cancellation, every later call returns 0
        ' straight away, with no query and no prompt.
        If Not PATCH_32_ABANDONNE Then
            Try
                ' A calcul counts as already processed as soon as it has at least one economic
                ' indicator line. Distinct collapses its many lines to a single entry.
                Dim listeCalculsDejaTraites = (From source In db.CalculLigneIndicateurEconomique Select source.CalculX).Distinct().ToList()

                Dim listeRef As List(Of Calcul) = (From source In db.Calcul Where source.Code_methode_calcul = 1 Select source).ToList

                ' Except keeps only the method-1 calculs absent from the processed list. For
                ' example, 50 method-1 calculs of which 20 already have lines leave 30 to process.
                Me.ListeCalculs = listeRef.Except(listeCalculsDejaTraites).ToList

                If Me.ListeCalculs.Count > 0 Then
                    ' The message joins two translated sentences. Yes returns the number of
                    ' calculs to process.
                    Dim resultReponse = MsgBox(Traduire("Un patch sur les calculs doit être lancé. Il peut être très long à s'éxécuter. ", False, False, "") + Traduire("Voulez-vous le lancer maintenant, ou préférez-vous le lancer plus tard ?", False, False, ""), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE)
                    If resultReponse = MsgBoxResult.Yes Then
                        Return Me.ListeCalculs.Count
                    Else
                        ' A No answer leaves the flag set, so the question is not asked again by
                        ' later calls.
                        PATCH_32_ABANDONNE = True
                        Return 0
                    End If
                Else
                    Return 0
                End If
            Catch ex As Exception
                ' A failure while querying is reported through ErrorMessage and treated like an
                ' empty list by returning 0.
                ErrorMessage(ex, MethodBase.GetCurrentMethod)
                Return 0
            End Try
        Else
            Return 0
        End If
    End Function

    Public Overrides Function GetAffichageFermeture() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Does no work itself and always reports success; the data changes happen in WorkerDoWork.
    ''' </summary>
    Public Overrides Function AppliquerPatch() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Handles each calcul in turn. A failure in one calcul is reported and the loop goes on to the
    ''' next one. Progress is reported after each calcul as the number handled so far, with the
    ''' calcul's Nom attached.
    ''' </summary>
    Public Overrides Sub WorkerDoWork(worker As System.ComponentModel.BackgroundWorker)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ChangerCultureInfo()

        Dim mustPurge = False

        ' Relies on GetWorkerMaximum having filled ListeCalculs; otherwise the sub ends without
        ' reporting any progress.
        If Not IsNothing(Me.ListeCalculs) AndAlso Me.ListeCalculs.Count > 0 Then
            EcritFunctionName(MethodBase.GetCurrentMethod)
            ' Progress starts at 0 before the first calcul is handled.
            worker.ReportProgress(0)
            Dim i = 0
            Dim nbErreurs = 0

            For Each calculATraiter In Me.ListeCalculs
                ' The Using block disposes each Ration at the end of its iteration, including when
                ' Exit Sub leaves on cancellation.
                Using eie2 As New Ration
                    Dim codeTechnicienPrec As Integer
                    Dim codeRegionPrec As Integer
                    Try
                        ' -1 means the global was not changed. The restore code further down only
                        ' writes back values of 0 or more.
                        codeTechnicienPrec = -1
                        codeRegionPrec = -1

                        ' Copies each public property of the Calcul onto the Ration by reflection.
                        ' A property that cannot be read or set throws, and the empty catch skips
                        ' it, so the copy is best-effort.
                        For Each prop In calculATraiter.GetType.GetProperties()
                            Try
                                prop.SetValue(eie2, prop.GetValue(calculATraiter, Nothing), Nothing)
                            Catch ex As Exception

                            End Try
                        Next

                        ' The atelier is not copied from the calcul; it is taken from the calcul's
                        ' production.
                        eie2.CodeAtelier = ProductionViewModel.GetElementByCode(eie2.Code_production).Code_atelier

                        eie2.ChargementCalcul = True

                        ' The owner's code is made global so that every later load and every
                        ' delete/insert query in this iteration uses it. The previous value is
                        ' kept so it can be restored afterwards.
                        If eie2.Code_user <> CODE_TECHNICIEN_BASE Then
                            codeTechnicienPrec = CODE_TECHNICIEN_BASE
                            CODE_TECHNICIEN_BASE = eie2.Code_user
                        End If

                        If eie2.Code_region_user <> CODE_REGION_BASE Then
                            codeRegionPrec = CODE_REGION_BASE
                            CODE_REGION_BASE = eie2.Code_region_user
                        End If

                        eie2.ChargementCalcul = True

                        ' Stays set to the last calcul processed; it is not restored.
                        CODE_CALCUL_EN_COURS = eie2.Code_calcul

                        Dim calculFin As Calcul = Nothing
                        ' The end calcul is loaded only when Code_calcul_fin is set and its Val is
                        ' non-zero.
                        If Not IsNothing(eie2.Code_calcul_fin) AndAlso Val(eie2.Code_calcul_fin) <> 0 Then
                            calculFin = CalculRepository.GetElementByCode(eie2.Code_calcul_fin, -1, -1)

                            If Not IsNothing(calculFin) Then
                                ' The end-of-fattening ration is built by the same best-effort
                                ' reflective copy and shares the main ration's atelier.
                                eie2.RationFinEngraissement = New Ration

                                For Each prop In calculFin.GetType().GetProperties()
                                    Try
                                        prop.SetValue(eie2.RationFinEngraissement, prop.GetValue(calculFin, Nothing), Nothing)
                                    Catch ex As Exception

                                    End Try
                                Next

                                eie2.RationFinEngraissement.CodeAtelier = eie2.CodeAtelier
                                eie2.RationFinEngraissement.ChargementCalcul = True

                            End If
                        End If

                        ' A previous calcul, when present, becomes the alternative ration the same
                        ' way and marks the permutation as done.
                        If Not IsNothing(eie2.Code_calcul_prec) AndAlso Val(eie2.Code_calcul_prec) <> 0 Then
                            Dim calculAlternatif = CalculRepository.GetElementByCode(eie2.Code_calcul_prec, -1, -1)

                            If Not IsNothing(calculAlternatif) Then
                                eie2.RationAlternative = New Ration

                                For Each prop In calculAlternatif.GetType().GetProperties()
                                    Try
                                        prop.SetValue(eie2.RationAlternative, prop.GetValue(calculAlternatif, Nothing), Nothing)
                                    Catch ex As Exception

                                    End Try
                                Next

                                eie2.PermutationEffectuee = True
                                eie2.PermutationEffectuee = True
                                eie2.RationAlternative.CodeAtelier = eie2.CodeAtelier
                                eie2.RationAlternative.ChargementCalcul = True
                            End If
                        End If

                        ' The first step is initialised with additive correction. IdealSystem is
                        ' then False for option 0 and True for any other option.
                        eie2.CorrectionViewModel.MethodeAdditive = True
                        eie2.InitialiserPremiereEtape()

                        If eie2.Code_option_calcul = 0 Then
                            eie2.CorrectionViewModel.IdealSystem = False
                        Else
                            eie2.CorrectionViewModel.IdealSystem = True
                        End If

                        ' Criteria, corrections and actions are loaded after this first advance;
                        ' products and ration contents are loaded after the second one below.
                        eie2.SetEtapeSuivant()

                        eie2.ChargerCriteres(True)
                        eie2.ChargerCriteresEconomiques(True)
                        eie2.ChargerCriteresElevage(True)

                        eie2.ChargerListeCorrectionsCalcul()

                        ' The lookup uses the owner's codes just made global. When no row matches,
                        ' FirstOrDefault yields Nothing and the existing action list is kept.
                        Dim actionCalcul = (From ac In db.CalculActionCalcul Where ac.Code_calcul = eie2.Code_calcul And ac.Code_user = CODE_TECHNICIEN_BASE And ac.Code_region_user = CODE_REGION_BASE Select ac.ActionCalculX).FirstOrDefault
                        If Not IsNothing(actionCalcul) Then
                            eie2.ActionCalculViewModel.ListeActionCalcul = actionCalcul
                        End If

                        If Not IsNothing(eie2.ActionCalculViewModel.ListeActionCalcul) Then
                            eie2.ActionCalculViewModel.InitValeursActionCalcul()
                        End If

                        eie2.SetEtapeSuivant()
                        eie2.InitialiserProduitsCalcul()
                        eie2.ChargerProduitsCalcul()

                        eie2.ChargerContenuRation()

                        If Not IsNothing(eie2.IndicateurViewModel.ListeIndicateur) AndAlso eie2.IndicateurViewModel.ListeIndicateur.Count > 0 Then
                            ' The price comes from indicator code 10 when indicators exist. With
                            ' no match SingleOrDefault gives the default value; with several
                            ' matches it throws and the outer Catch handles this calcul.
                            eie2.PrixLitre = (From ind In eie2.IndicateurViewModel.ListeIndicateur Where ind.Code_indicateur = 10 Select ind.Valeur).SingleOrDefault
                        End If

                        eie2.ChargerPrixLait()
                        eie2.ChargerListeCorrections()
                        eie2.ChargerListeIndicateurs()

                        eie2.ChargerListeIndicateursEconomiques()

                        eie2.RecalculeTout()

                        ' Only a coherent ration is saved. An incoherent one is counted in
                        ' nbErreurs, and nothing is deleted or written for it.
                        If eie2.VerifieCoherenceRation() Then

                            ' Complementation is computed, then the ration is recalculated,
                            ' advanced one step and recalculated again.
                            eie2.CalculeComplementationEtape4()
                            eie2.RecalculeTout()

                            eie2.SetEtapeSuivant()
                            eie2.RecalculeTout()

                            Dim etape4_5 As EtapeCalcul = Nothing
                            Dim etapeResultFinal As EtapeCalcul = Nothing
                            ' Among steps numbered above 4, step 4.5 is remembered. Each later
                            ' step gets a fresh ListeProduitCumulee made of copies of step 4.5's
                            ' cumulative products, plus copies of its own products unless it is
                            ' step 7 or 8. For example, 3 cumulative products in step 4.5 and 2 of
                            ' its own give step 5 five entries, while step 7 gets three. This
                            ' needs step 4.5 to come before those steps in the list.
                            For Each etape In eie2.ListeEtapesCalcul
                                If etape.Numero > 4.0 Then
                                    If etape.Numero = 4.5 Then
                                        etape4_5 = etape
                                    Else
                                        Try
                                            etape.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

                                            For Each proCalcul In etape4_5.Donnees.ListeProduitCumulee
                                                Dim proCalculAAjouter = New ProduitCalcul
                                                proCalculAAjouter.CopyFrom(proCalcul)
                                                etape.Donnees.ListeProduitCumulee.Add(proCalculAAjouter)
                                            Next

                                            If Not (etape.Numero = 7) And Not (etape.Numero = 8) Then
                                                For Each proCalcul In etape.Donnees.ListeProduitCalcul
                                                    Dim proCalculAAjouter = New ProduitCalcul
                                                    proCalculAAjouter.CopyFrom(proCalcul)
                                                    etape.Donnees.ListeProduitCumulee.Add(proCalculAAjouter)
                                                Next
                                            Else
                                                ' When both step 7 and step 8 are present, the one
                                                ' met last in the list becomes the final result
                                                ' step.
                                                etapeResultFinal = etape
                                            End If
                                        Catch ex As Exception
                                            ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                                        End Try
                                    End If
                                End If
                            Next

                            If Not IsNothing(etapeResultFinal) Then
                                ' The final step becomes current and gets a default
                                ' complementation ceiling of 60 when none is set. Then the CI view
                                ' model is built and prepared.
                                eie2.EtapeEnCours = etapeResultFinal

                                If IsNothing(eie2.Niveau_maximum_complementation) Then
                                    eie2.Niveau_maximum_complementation = 60
                                End If

                                eie2.InitCIViewModel()
                                eie2.CIViewModel.PreparerCalculCIRobots()

                            End If

                            ' Fills the lists that the insert loops below read from.
                            eie2.RemplitQuantitesPourSauvegarde()

                            ' The owner's existing rows for this calcul are removed from all four
                            ' result tables. This is submitted on its own, so the deletions are
                            ' applied before the new rows are queued.
                            db.IndicateurCalcul.DeleteAllOnSubmit((From cal In db.IndicateurCalcul Where cal.Code_calcul = eie2.Code_calcul And cal.Code_user = CODE_TECHNICIEN_BASE And cal.Code_region_user = CODE_REGION_BASE))
                            db.CalculLigneIndicateurEconomique.DeleteAllOnSubmit((From cal In db.CalculLigneIndicateurEconomique Where cal.Code_calcul = eie2.Code_calcul And cal.Code_user = CODE_TECHNICIEN_BASE And cal.Code_region_user = CODE_REGION_BASE))
                            db.CalculApportBesoin.DeleteAllOnSubmit((From cal In db.CalculApportBesoin Where cal.Code_calcul = eie2.Code_calcul And cal.Code_user = CODE_TECHNICIEN_BASE And cal.Code_region_user = CODE_REGION_BASE))
                            db.NutrimentCalcul.DeleteAllOnSubmit((From cal In db.NutrimentCalcul Where cal.Code_calcul = eie2.Code_calcul And cal.Code_user = CODE_TECHNICIEN_BASE And cal.Code_region_user = CODE_REGION_BASE))

                            db.SubmitChanges()

                            EcritLog("IndicateurCalcul")
                            ' Each saved indicator becomes a row keyed by calcul, owner and step,
                            ' with Statut 1. The next two loops do the same for economic lines and
                            ' apport/besoin.
                            For Each cal In eie2.IndicateurViewModel.ListeIndicateurASauvegarder
                                Dim ind As New IndicateurCalcul
                                ind.Code_calcul = eie2.Code_calcul
                                ind.Code_indicateur = cal.Code_indicateur
                                ind.Code_user = CODE_TECHNICIEN_BASE
                                ind.Code_region_user = CODE_REGION_BASE
                                ind.Code_etape_calcul = cal.Code_etape_calcul
                                ind.Niveau = cal.Niveau
                                ind.Robot = cal.Robot
                                ind.Valeur = cal.Valeur
                                ind.Statut = 1
                                db.IndicateurCalcul.InsertOnSubmit(ind)
                            Next

                            EcritLog("IndicateurEconomiqueCalcul")
                            For Each cal In eie2.IndicateurEconomiqueViewModel.ListeIndicateurEconomiqueASauvegarder
                                Dim ind As New CalculLigneIndicateurEconomique
                                ind.Code_calcul = eie2.Code_calcul
                                ind.Code_ligne_indicateur_economique = cal.Code_ligne_indicateur_economique
                                ind.Code_user = CODE_TECHNICIEN_BASE
                                ind.Code_region_user = CODE_REGION_BASE
                                ind.Valeur = cal.Valeur
                                ind.Code_etape_calcul = cal.Code_etape_calcul
                                ind.Niveau = cal.Niveau
                                ind.Robot = cal.Robot
                                ind.Statut = 1
                                db.CalculLigneIndicateurEconomique.InsertOnSubmit(ind)
                            Next

                            EcritLog("ListeApportBesoin")

                            For Each cal In eie2.ListeApportBesoinASauvegarder
                                Dim ind As New CalculApportBesoin
                                ind.Code_calcul = eie2.Code_calcul
                                ind.Code_nutriment = cal.Code_nutriment
                                ind.Code_user = CODE_TECHNICIEN_BASE
                                ind.Code_region_user = CODE_REGION_BASE
                                ind.Apport = cal.Apport
                                ind.Besoin = cal.Besoin
                                ind.Code_etape_calcul = cal.Code_etape_calcul
                                ind.Niveau = cal.Niveau
                                ind.Robot = cal.Robot
                                ind.Statut = 1
                                db.CalculApportBesoin.InsertOnSubmit(ind)
                            Next

                            ' Nutrient rows are written for two kinds of step. Steps 7 and 8 save
                            ' each CI level except -8 with Robot False, then the day-count levels
                            ' with Robot True. Step 4.5 saves the ration's nutrient list at level
                            ' 0. No other step writes nutrient rows.
                            For Each etape In eie2.ListeEtapesCalcul
                                Select Case etape.Numero
                                    Case 7, 8
                                        EcritLog(CStr(etape.Numero))
                                        For Each niveauCIAsauvegarder In etape.ListeNiveauCI
                                            If Not (niveauCIAsauvegarder.Code_niveau_CI = -8) Then
                                                For Each nut In niveauCIAsauvegarder.Donnees.ListeNutrimentsEtapeEnCours
                                                    Dim nutrimentAinserer As New NutrimentCalcul
                                                    nutrimentAinserer.Code_calcul = eie2.Code_calcul
                                                    nutrimentAinserer.Code_nutriment = nut.Code_nutriment
                                                    nutrimentAinserer.Code_user = CODE_TECHNICIEN_BASE
                                                    nutrimentAinserer.Code_region_user = CODE_REGION_BASE
                                                    nutrimentAinserer.Valeur = nut.Valeur
                                                    nutrimentAinserer.Niveau = niveauCIAsauvegarder.Code_niveau_CI
                                                    nutrimentAinserer.Robot = False
                                                    nutrimentAinserer.Code_etape_calcul = etape.Code_etape_calcul
                                                    nutrimentAinserer.NutrimentX = Nothing
                                                    nutrimentAinserer.Statut = 1
                                                    db.NutrimentCalcul.InsertOnSubmit(nutrimentAinserer)
                                                    ' The in-memory nutrient also receives the calcul
                                                    ' code, not only the inserted row.
                                                    nut.Code_calcul = eie2.Code_calcul
                                                Next
                                            End If
                                        Next

                                        If Not IsNothing(etape.ListeNiveauCINbJours) AndAlso etape.ListeNiveauCINbJours.Count > 0 Then
                                            EcritLog("Tableau nb jours")

                                            ' Reads entries 0 to 4, so a non-empty
                                            ' ListeNiveauCINbJours must hold at least five levels.
                                            For j = 0 To 4
                                                For Each nut In etape.ListeNiveauCINbJours(j).Donnees.ListeNutrimentsEtapeEnCours
                                                    Dim nutrimentAinserer As New NutrimentCalcul
                                                    nutrimentAinserer.Code_calcul = eie2.Code_calcul
                                                    nutrimentAinserer.Code_nutriment = nut.Code_nutriment
                                                    nutrimentAinserer.Code_user = CODE_TECHNICIEN_BASE
                                                    nutrimentAinserer.Code_region_user = CODE_REGION_BASE
                                                    nutrimentAinserer.Valeur = nut.Valeur
                                                    nutrimentAinserer.Niveau = etape.ListeNiveauCINbJours(j).Code_niveau_CI
                                                    nutrimentAinserer.Robot = True
                                                    nutrimentAinserer.Code_etape_calcul = etape.Code_etape_calcul
                                                    nutrimentAinserer.NutrimentX = Nothing
                                                    nutrimentAinserer.Statut = 1
                                                    db.NutrimentCalcul.InsertOnSubmit(nutrimentAinserer)
                                                    nut.Code_calcul = eie2.Code_calcul
                                                Next
                                            Next

                                        End If
                                    Case 4.5
                                        Dim is4_5 = False

                                        If etape.Numero = 4.5 Then
                                            is4_5 = True
                                        End If

                                        If is4_5 Then
                                            For Each nut In eie2.ListeNutrimentsCalcul
                                                Dim nutrimentAinserer As New NutrimentCalcul
                                                nutrimentAinserer.Code_calcul = eie2.Code_calcul
                                                nutrimentAinserer.Code_nutriment = nut.Code_nutriment
                                                nutrimentAinserer.Code_user = CODE_TECHNICIEN_BASE
                                                nutrimentAinserer.Code_region_user = CODE_REGION_BASE
                                                nutrimentAinserer.Valeur = nut.Valeur
                                                nutrimentAinserer.Niveau = 0
                                                nutrimentAinserer.Robot = False
                                                nutrimentAinserer.Code_etape_calcul = etape.Code_etape_calcul
                                                nutrimentAinserer.NutrimentX = Nothing
                                                nutrimentAinserer.Statut = 1
                                                db.NutrimentCalcul.InsertOnSubmit(nutrimentAinserer)
                                                nut.Code_calcul = eie2.Code_calcul
                                            Next
                                        End If
                                End Select
                            Next

                            ' All rows queued for this calcul are written by this one submit.
                            db.SubmitChanges()

                        Else
                            nbErreurs += 1
                        End If

                        ' Success path: the owner codes are switched back, so the next calcul
                        ' starts from the original globals.
                        If codeTechnicienPrec >= 0 Then
                            CODE_TECHNICIEN_BASE = codeTechnicienPrec
                        End If

                        If codeRegionPrec >= 0 Then
                            CODE_REGION_BASE = codeRegionPrec
                        End If

                    Catch ex As Exception
                        ' On any failure, ErrorMessage reports it, DiscardInsertsAndDeletes is
                        ' called and the saved globals are restored. The loop then moves on to the
                        ' next calcul.
                        ErrorMessage(ex, MethodBase.GetCurrentMethod)
                        DiscardInsertsAndDeletes()
                        If codeTechnicienPrec >= 0 Then
                            CODE_TECHNICIEN_BASE = codeTechnicienPrec
                        End If

                        If codeRegionPrec >= 0 Then
                            CODE_REGION_BASE = codeRegionPrec
                        End If

                    End Try

                    ' Cancellation is checked only between calculs, after the globals are
                    ' restored. It marks the patch abandoned, so GetWorkerMaximum returns 0 later
                    ' on, and progress for this calcul is not reported.
                    If worker.CancellationPending Then
                        PATCH_32_ABANDONNE = True
                        Exit Sub
                    End If

                    i += 1

                    ' i counts every calcul attempted, including failed and incoherent ones.
                    ' OpenBaseSandifeed(False) therefore runs after the 10th, 20th, 30th calcul and
                    ' so on.
                    If i Mod 10 = 0 Then
                        OpenBaseSandifeed(False)
                    End If
                End Using

                ' i runs from 1 up to ListeCalculs.Count, which is the count that GetWorkerMaximum
                ' returned.
                worker.ReportProgress(i, calculATraiter.Nom)

            Next
        End If
    End Sub

End Class
