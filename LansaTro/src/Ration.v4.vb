' SauvegarderRation writes one ration to the database: the main ration, or one of its two
' companion rations (the alternative one, named with "~PREC", or the end-of-fattening one, named
' with "~FIN"). It first inserts a new CALCUL record or copies the in-memory values onto the
' stored one. It then deletes every child row keyed by that calculation code and re-inserts them
' from memory, one batch at a time: actions, criteria, fattening periods, products per step, the
' rationing plan, product info, nutrients, indicators, quantities and comments. Each batch is
' submitted on its own and rolled back alone if it fails, so later batches still run. After the
' main ration is saved, the method calls itself once for each companion that is still held in
' memory, and each companion is linked back to the main record.
Imports System.Reflection

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable


#Region "Sauvegarde"
    ''' <summary>
    ''' Called with both flags False for the main ration; the method itself makes the calls with one
    ''' flag set to True for the companions. effetEnvironnement is used only by the
    ''' breeding-criteria save further down. When a flag is True, Me is still the main ration, so
    ''' unqualified members such as Nom, PrixLitre, Code_calcul, Code_calcul_prec and
    ''' Code_calcul_fin refer to the main ration, not to the one being written.
    ''' </summary>
    Public Sub SauvegarderRation(ByVal effetEnvironnement As EffetEnvironnementCalcul, Optional ByVal estRationAlternative As Boolean = False, Optional ByVal estRationFinEngraissement As Boolean = False)
        ' StartTimer and ShowTimer measure the sections of this save as they go; StartTimerAll
        ' pairs with the ShowTimerAll call at the very end, which reports the total time.
        Stopwatch.StartTimer()
        Stopwatch.StartTimerAll()
        ' Only on a main save: the user may drop the end-of-fattening companion, and stored
        ' companion records that no longer have an in-memory counterpart are deleted before
        ' anything is written.
        If Not estRationAlternative And Not estRationFinEngraissement Then
            If Not IsNothing(RationFinEngraissement) Then
                ' On a No answer, the stored end-of-fattening record is deleted when its code is
                ' set, and RationFinEngraissement is set to Nothing, so the recursive save at the
                ' end of the method skips it.
                If MsgBox(Traduire("Voulez-vous conserver la ration 'Fin d'engraissement' ? ", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                    ' The code is used as a truth value, so a nonzero code means a stored
                    ' end-of-fattening record exists; a code of 0 deletes nothing.
                    If Not IsNothing(Code_calcul_fin) AndAlso Code_calcul_fin Then
                        CalculViewModel.SupprimerCalcul(Code_calcul_fin, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
                    End If
                    RationFinEngraissement = Nothing
                End If
            End If
            ' There is no question here: when no alternative ration is held in memory, any
            ' alternative record still stored under Code_calcul_prec is deleted outright.
            If IsNothing(RationAlternative) Then
                If Not IsNothing(Code_calcul_prec) AndAlso Code_calcul_prec Then
                    CalculViewModel.SupprimerCalcul(Code_calcul_prec, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
                End If
            End If
        End If
        ' Picks the ration to write. If both flags were True, the end-of-fattening ration would
        ' win because it is assigned last.
        Dim rationCible As Ration = Me
        If estRationAlternative Then rationCible = RationAlternative
        If estRationFinEngraissement Then rationCible = RationFinEngraissement
        ' Normalises the name to upper case and cuts it to 50 characters, and cuts the description
        ' to 250; for example, a 60-character name keeps its first 50 characters.
        rationCible.Nom = UCase(rationCible.Nom)
        If Not IsNothing(rationCible.Nom) Then
            If rationCible.Nom.Length > 50 Then
                rationCible.Nom = Left(rationCible.Nom, 50)
            End If
        End If
        If Not IsNothing(rationCible.Description) Then
            If rationCible.Description.Length > 250 Then
                rationCible.Description = Left(rationCible.Description, 250)
            End If
        End If
        ' When saving the alternative ration while the main ration already points to a stored
        ' alternative record, the target takes over that code, so the update branch below runs
        ' instead of creating a second record.
        If estRationAlternative Then
            If Not IsNothing(Code_calcul_prec) AndAlso Code_calcul_prec Then
                Dim can_calcul = CalculRepository.GetElementByCode(Code_calcul_prec, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
                If Not IsNothing(can_calcul) Then
                    rationCible.Code_calcul = Code_calcul_prec
                End If
            End If
        End If

        ' A code of 0 means this ration has never been stored: a new CALCUL record is created. Any
        ' other code goes to the update branch.
        If rationCible.Code_calcul = 0 Then
            EcritLog("Ajoute")
            ' The new key comes from GestionDonnees.NewCode for the CALCUL table. The record is
            ' stamped with the current technician and region, and its creation and last-use dates
            ' are set to now.
            rationCible.Code_calcul = CInt(GestionDonnees.NewCode("CALCUL"))
            rationCible.Code_user = CODE_TECHNICIEN_BASE
            rationCible.Code_region_user = CODE_REGION_BASE
            rationCible.Date_creation = DateTime.Now
            rationCible.Date_derniere_utilisation = DateTime.Now
            ' PrixLitre belongs to Me, so a companion ration is stored with the main ration's
            ' price per litre.
            rationCible.Prix_vente_litre = PrixLitre
            ' A new record starts with no companion links and not archived; the main record gets
            ' its links later, in the linking block below.
            rationCible.Code_calcul_prec = 0
            rationCible.Code_calcul_fin = 0
            rationCible.Archive = False

            ' Companion rations get a name suffix, "~PREC" for the alternative and "~FIN" for the
            ' end of fattening; a main ration keeps its own name and skips the search for a unique
            ' name.
            Dim nomDejaUtilise As String = ""
            Dim lookForNewName As Boolean = False
            If estRationAlternative Then
                lookForNewName = True
                nomDejaUtilise = "~PREC"
            End If
            If estRationFinEngraissement Then
                lookForNewName = True
                nomDejaUtilise = "~FIN"
            End If
            If lookForNewName Then
                Dim configTrouve As Boolean = False
                ' The candidate name is built from the main ration's Nom, trimmed and upper-cased,
                ' not from the target's own name.
                Dim nomSansEffectifConfig As String = UCase(Trim(Nom))
                nomSansEffectifConfig = nomSansEffectifConfig & nomDejaUtilise
                ' Keeps the suffix when the name is too long. For example, a 48-character main
                ' name plus "~FIN" makes 52 characters, so the first 46 are kept and "~FIN" is
                ' appended, giving exactly 50.
                If nomSansEffectifConfig.Length > 50 Then
                    nomSansEffectifConfig = Left(nomSansEffectifConfig, 50 - nomDejaUtilise.Length) & nomDejaUtilise
                End If
                Dim i As Integer = 1

                ' Repeats until no CALCUL row with this name exists for the current technician and
                ' region. Each time the name is taken, a counter goes in before the suffix:
                ' RATION~PREC is tried, then RATION1~PREC, then RATION2~PREC. The base is
                ' shortened by the counter's length so the total stays within 50 characters.
                Do While Not configTrouve
                    ' Single quotes in the name are doubled so that the quoted literal in the
                    ' query stays well formed.
                    Dim reqExists As String = "Select * from CALCUL where nom = '" & Replace(nomSansEffectifConfig, "'", "''") & "' and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                    Dim isExist As Boolean = myBaseConnector.IsLigneExists(reqExists)
                    If isExist Then
                        nomSansEffectifConfig = Left(UCase(Trim(Nom)), 50 - nomDejaUtilise.Length - i.ToString.Length) & i & nomDejaUtilise
                        i = i + 1
                    Else
                        configTrouve = True
                    End If
                Loop
                rationCible.Nom = nomSansEffectifConfig
            End If
            ' The new record, with its unique name, is stored through the repository before the
            ' main record is made to point at it.
            CalculRepository.SauvegarderRation(rationCible)
            ' Links a newly created companion to the main record. The main CALCUL row is loaded by
            ' Me.Code_calcul, its prec or fin code is set to the new code, and the same value is
            ' mirrored on Me. On failure, pending updates are discarded and the error is logged.
            If estRationAlternative Or estRationFinEngraissement Then

                Try
                    Dim calculPrincipal As Calcul = CalculRepository.GetElementByCode(Code_calcul, -1, -1)
                    If estRationAlternative Then
                        calculPrincipal.Code_calcul_prec = rationCible.Code_calcul
                        Code_calcul_prec = rationCible.Code_calcul
                    End If
                    If estRationFinEngraissement Then
                        calculPrincipal.Code_calcul_fin = rationCible.Code_calcul
                        Code_calcul_fin = rationCible.Code_calcul
                    End If
                    calculPrincipal.Statut = 2
                    db.SubmitChanges()
                Catch ex As Exception
                    Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                    DiscardUpdates()
                End Try
            End If
        Else

            ' Update branch: the stored copy of the record is loaded, and the target's property
            ' values are copied onto it.
            EcritLog("Modif")
            Dim calculDBCopy As Calcul = CalculRepository.GetElementByCode(rationCible.Code_calcul, -1, -1)

            rationCible.Date_derniere_utilisation = DateTime.Now
            rationCible.Prix_vente_litre = PrixLitre
            ' Companion names are rebuilt here from the main name and the suffix, cut to 45
            ' characters plus "~PREC" or to 46 plus "~FIN", so each is at most 50. Unlike the
            ' insert branch, no check is made for a name that is already in use.
            If estRationAlternative Then
                rationCible.Nom = Nom & "~PREC"
                If rationCible.Nom.Length > 50 Then
                    rationCible.Nom = Left(rationCible.Nom, 45) & "~PREC"
                End If
            End If
            If estRationFinEngraissement Then
                rationCible.Nom = Nom & "~FIN"
                If rationCible.Nom.Length > 50 Then
                    rationCible.Nom = Left(rationCible.Nom, 46) & "~FIN"
                End If
            End If
            ' Reflection copy. For each public property of the target whose name also exists on
            ' the stored object's type, value types and strings are copied across; properties of
            ' other class types are only written to the log.
            Dim pis As PropertyInfo() = rationCible.GetType().GetProperties()
            For Each pi As PropertyInfo In pis
                Try
                    If Not IsNothing(calculDBCopy.GetType().GetProperty(pi.Name)) Then

                        ' Or evaluates both sides. A String passes through the name test even
                        ' though it is a class, so text columns are copied while references to
                        ' other objects are not.
                        If Not pi.PropertyType.IsClass Or pi.PropertyType.Name = "String" Then
                            pi.SetValue(calculDBCopy, pi.GetValue(rationCible, Nothing), Nothing)
                        Else
                            EcritLog(pi.Name)
                        End If
                    End If
                Catch : End Try
            Next
            ' The stored record gets Statut 2 and is submitted; if that fails, pending updates are
            ' discarded so they do not leak into the later batches.
            calculDBCopy.Statut = 2
            Try
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                DiscardUpdates()
            End Try


            ' Same linking as in the insert branch. It keeps the main record's Code_calcul_prec or
            ' Code_calcul_fin, and Me's matching field, pointing at this companion's code.
            If estRationAlternative Or estRationFinEngraissement Then
                Try
                    Dim calculPrincipal As Calcul = CalculRepository.GetElementByCode(Code_calcul, -1, -1)
                    If estRationAlternative Then
                        calculPrincipal.Code_calcul_prec = rationCible.Code_calcul
                        Code_calcul_prec = rationCible.Code_calcul
                    End If
                    If estRationFinEngraissement Then
                        calculPrincipal.Code_calcul_fin = rationCible.Code_calcul
                        Code_calcul_fin = rationCible.Code_calcul
                    End If
                    calculPrincipal.Statut = 2
                    db.SubmitChanges()
                Catch ex As Exception
                    Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                    DiscardUpdates()
                End Try
            End If

            Stopwatch.ShowTimer()
        End If

        'Suppression de toutes les donnees enregistrees pour ce calcul
        myBaseConnector.LanceRequete("Delete from Calcul_action_calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        ' Together with the statement just above and the ones below, this clears every child row
        ' keyed by this calculation code for the current technician and region. All of them are
        ' inserted again afterwards, so saving the same ration twice does not duplicate rows.
        myBaseConnector.LanceRequete("Delete from Effet_environnement_calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)

        myBaseConnector.LanceRequete("Delete from Produit_calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Produit_calcul_info where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Niveau_CI_robot_calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Nutriment_produit_calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Indicateur_calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Calcul_Ligne_Indicateur_Economique where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Calcul_Apport_Besoin where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)

        myBaseConnector.LanceRequete("Delete from Quantite_Calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Nutriment_Calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)

        myBaseConnector.LanceRequete("Delete from Calcul_periode_engraissement where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        myBaseConnector.LanceRequete("Delete from Commentaire_calcul where Code_calcul = " & rationCible.Code_calcul & " And Code_user = " & CODE_TECHNICIEN_BASE & " And Code_region_user = " & CODE_REGION_BASE)
        ' The CDC rows are removed through their repository, using the user and region codes held
        ' on the target ration itself.
        BaseRepository.CDCCalculRepository.SupprimerCDCSQL(rationCible.Code_calcul, rationCible.Code_user, rationCible.Code_region_user)

        OpenBaseSandifeed(False)
        Stopwatch.ShowTimer()

        Dim dejaBackUp As Boolean = False
        ' When the current step is step 4, its data is cloned, the ration moves on to the next
        ' step, and the clone becomes that step's data. dejaBackUp records this, so that
        ' SetEtapePrecedent is called once all rows are saved.
        If rationCible.EtapeEnCours.Numero = 4 Then
            Dim backuped As Object = rationCible.EtapeEnCours.Donnees.Clone()
            rationCible.SetEtapeSuivant()
            rationCible.EtapeEnCours.Donnees = backuped
            dejaBackUp = True
        End If

        ' Writes at most one CalculActionCalcul row, for the action currently selected in
        ' ActionCalculViewModel. If the submit fails, the pending inserts and deletes are
        ' discarded.
        If Not IsNothing(rationCible.ActionCalculViewModel) AndAlso Not IsNothing(rationCible.ActionCalculViewModel.ListeActionCalcul) Then
            EcritLog("ActioncCalcul")
            If Not IsNothing(rationCible.ActionCalculViewModel.ListeActionCalcul) Then
                Dim cac As New CalculActionCalcul()
                cac.Code_calcul = rationCible.Code_calcul
                cac.Code_action_calcul = rationCible.ActionCalculViewModel.ListeActionCalcul.Code_action_calcul
                cac.Code_user = CODE_TECHNICIEN_BASE
                cac.Code_region_user = CODE_REGION_BASE
                cac.Statut = 1
                db.CalculActionCalcul.InsertOnSubmit(cac)
            End If

            Try
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                DiscardInsertsAndDeletes()
            End Try
        End If

        ' The three criteria lists of CriteresViewModel are saved under the target's code by their
        ' own repositories; only the breeding criteria also receive effetEnvironnement.
        CalculCritereRepository.SauvegarderCriteresCalcul(rationCible.CriteresViewModel.ListeCalculCritere, rationCible.Code_calcul)
        CalculCritereEconomiqueRepository.SauvegarderCriteresCalcul(rationCible.CriteresViewModel.ListeCalculCritereEconomique, rationCible.Code_calcul)
        CalculCritereElevageRepository.SauvegarderCriteresCalcul(rationCible.CriteresViewModel.ListeCalculCritereElevage, rationCible.Code_calcul, effetEnvironnement)

        EcritLog("PeriodeEngraissement")
        ' The flag is read from Me.CorrectionViewModel, so the main ration's setting also decides
        ' for a companion. Each fattening period produces one row for GMQ, taken from periode.GMQ,
        ' and one for PoidsVif, taken from periode.PV; for example, 3 periods give 6 rows.
        If Me.CorrectionViewModel.IsCriteresConduites Then
            If Not IsNothing(rationCible.PeriodeEngraissementViewModel) AndAlso Not IsNothing(rationCible.PeriodeEngraissementViewModel.ListePeriodesEngraissement) Then
                Dim listeCodeCritere As Declarations.CodesCriteres() = {CodesCriteres.GMQ, CodesCriteres.PoidsVif}
                For Each codeCritere As CodesCriteres In listeCodeCritere
                    For Each periode As PeriodeEngraissement In rationCible.PeriodeEngraissementViewModel.ListePeriodesEngraissement
                        Dim valeur As Single = 0
                        Select Case codeCritere
                            Case CodesCriteres.GMQ
                                valeur = periode.GMQ
                            Case CodesCriteres.PoidsVif
                                valeur = periode.PV
                        End Select
                        Dim calculPeriode As New CalculPeriodeEngraissement() With {.Code_calcul = rationCible.Code_calcul,
                                                                                    .Code_periode = periode.Code_periode_engraissement,
                                                                                    .Code_user = CODE_TECHNICIEN_BASE,
                                                                                    .Code_region_user = CODE_REGION_BASE,
                                                                                    .Code_critere = codeCritere,
                                                                                    .Valeur = valeur,
                                                                                    .Statut = 1}
                        db.CalculPeriodeEngraissement.InsertOnSubmit(calculPeriode)
                    Next
                Next

                Try
                    db.SubmitChanges()
                Catch ex As Exception

                    Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                    DiscardInsertsAndDeletes()
                End Try
            End If
        End If

        Stopwatch.ShowTimer()
        ' Called on the target ration after the criteria and periods are written and before the
        ' product rows are built.
        rationCible.RemplitQuantitesPourSauvegarde()
        Stopwatch.ShowTimer()

        EcritLog("ProduitCalcul")
        ' Gathers every distinct product code written in any product row below. The last-use date
        ' update and the per-product nutrient filter later rely on this list.
        Dim listeCodeProduitAConserver As New List(Of Integer)
        '............Produit_calcul

        Dim listeCalculProduits As New List(Of ProduitCalcul)
        For Each etape As EtapeCalcul In rationCible.ListeEtapesCalcul
            Select Case etape.Numero
#Region "4, 5 et 6"

                ' For steps 4, 5 and 6, only products whose Code_etape_calcul equals this step's
                ' code are written; products carried over from earlier steps are skipped. The rows
                ' written are numbered 1, 2, 3 in list order, and their references to related
                ' objects are cleared before insertion.
                Case 4, 5, 6
                    EcritLog(CStr(etape.Numero))
                    Dim i As Integer = 1
                    For Each produitEnCours As ProduitCalcul In etape.Donnees.ListeProduitCumulee
                        If produitEnCours.Code_etape_calcul = etape.Code_etape_calcul Then 'Pas rationnement
                            Dim produitCalculDB As New ProduitCalcul()
                            produitCalculDB.CopyFrom(produitEnCours)

                            produitCalculDB.Code_calcul = rationCible.Code_calcul
                            produitCalculDB.Code_user = CODE_TECHNICIEN_BASE
                            produitCalculDB.Code_region_user = CODE_REGION_BASE
                            produitCalculDB.Code_etape_calcul = etape.Code_etape_calcul
                            produitCalculDB.CalculX = Nothing
                            produitCalculDB.ProduitCalculInfoX = Nothing
                            produitCalculDB.ProduitX = Nothing
                            produitCalculDB.GroupeProduitX = Nothing
                            produitCalculDB.Numero_ordre = i

                            Select Case etape.Numero
                                ' Only step 5 keeps the product's Niveau; every other step writes
                                ' 0.
                                Case 5, 5.5
                                    produitCalculDB.Niveau = produitEnCours.Niveau
                                Case Else
                                    produitCalculDB.Niveau = 0
                            End Select


                            produitCalculDB.Statut = 1

                            db.ProduitCalcul.InsertOnSubmit(produitCalculDB)
                            i = i + 1
                            If Not listeCodeProduitAConserver.Contains(produitCalculDB.Code_produit) Then
                                listeCodeProduitAConserver.Add(produitCalculDB.Code_produit)
                            End If
                        End If
                        ' Every product in the cumulated list, including the skipped ones, gets
                        ' the target's calculation code in memory.
                        produitEnCours.Code_calcul = rationCible.Code_calcul
                    Next
                    Try
                        db.SubmitChanges()
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                        DiscardInsertsAndDeletes()
                    End Try
#End Region


#Region "7 et 8"

                Case 7, 8
                    EcritLog(CStr(etape.Numero))
                    ' Steps 7 and 8 are written only for the main ration. Each distinct
                    ' Code_niveau_CI is processed once (its first entry wins), and each product
                    ' code is written once within a level, with Niveau set to the level code and
                    ' Robot set to False.
                    If Not estRationAlternative And Not estRationFinEngraissement Then
                        EcritLog("ListeNiveauCI")
                        Dim codeNiveauCICree As New List(Of Integer)
                        Dim suppB12 As Boolean = False
                        For Each niveau In etape.ListeNiveauCI

                            If Not codeNiveauCICree.Contains(niveau.Code_niveau_CI) Then

                                Dim codeProduitCree As New List(Of Integer)

                                EcritLog(niveau.Code_niveau_CI)
                                For Each produitNiveauCi In niveau.Donnees.ListeProduitCalcul
                                    ' Products of level -8 are never written here, and the
                                    ' nutrient loop below skips the same level.
                                    If Not (niveau.Code_niveau_CI = -8) Then 'Pas B12
                                        If Not codeProduitCree.Contains(produitNiveauCi.Code_produit) Then

                                            Dim produitCalculDB As New ProduitCalcul()
                                            produitCalculDB.CopyFrom(produitNiveauCi)
                                            produitCalculDB.Code_calcul = rationCible.Code_calcul
                                            produitCalculDB.Code_user = CODE_TECHNICIEN_BASE
                                            produitCalculDB.Code_region_user = CODE_REGION_BASE
                                            produitCalculDB.Code_etape_calcul = etape.Code_etape_calcul
                                            produitCalculDB.Niveau = niveau.Code_niveau_CI
                                            produitCalculDB.Numero_ordre = produitNiveauCi.Numero_ordre
                                            produitCalculDB.Robot = False 'Pas robot
                                            produitCalculDB.Statut = 1
                                            produitCalculDB.ProduitX = Nothing
                                            produitCalculDB.CalculX = Nothing
                                            produitCalculDB.ProduitCalculInfoX = Nothing
                                            produitCalculDB.ProduitCalculInfoX = Nothing
                                            produitCalculDB.GroupeProduitX = Nothing
                                            produitCalculDB.ListeNutrimentsProduit = Nothing

                                            db.ProduitCalcul.InsertOnSubmit(produitCalculDB)
                                            codeProduitCree.Add(produitNiveauCi.Code_produit)

                                            EcritLog(produitCalculDB.Code_produit)

                                            If Not listeCodeProduitAConserver.Contains(produitCalculDB.Code_produit) Then
                                                listeCodeProduitAConserver.Add(produitCalculDB.Code_produit)
                                            End If
                                        Else
                                            ' This Else belongs to the duplicate test: suppB12
                                            ' turns True when a product code appears again within
                                            ' a level other than -8, and then EnvoieLog(False,
                                            ' False) is called once after the loop.
                                            suppB12 = True
                                        End If
                                    End If
                                Next
                                codeNiveauCICree.Add(niveau.Code_niveau_CI)
                            End If
                        Next
                        If suppB12 Then
                            EnvoieLog(False, False)
                        End If
                        Try
                            db.SubmitChanges()
                        Catch ex As Exception
                            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                            DiscardInsertsAndDeletes()
                        End Try

                        ' The robot table writes exactly five NiveauCIRobotCalcul rows, for levels
                        ' 1 to 5, each with the Fin value of entries 0 to 4. A non-empty
                        ' ListeNiveauCINbJours must therefore hold at least five entries.
                        If Not IsNothing(etape.ListeNiveauCINbJours) AndAlso etape.ListeNiveauCINbJours.Count > 0 Then
                            EcritLog("Nb jours")
                            For i = 0 To 4
                                Dim niveauRobot As New NiveauCIRobotCalcul()
                                niveauRobot.Code_calcul = rationCible.Code_calcul
                                niveauRobot.Code_user = CODE_TECHNICIEN_BASE
                                niveauRobot.Code_region_user = CODE_REGION_BASE
                                niveauRobot.Code_etape_calcul = etape.Code_etape_calcul
                                niveauRobot.Code_niveau_CI = i + 1
                                niveauRobot.Valeur = etape.ListeNiveauCINbJours(i).Fin
                                niveauRobot.Statut = 1

                                db.NiveauCIRobotCalcul.InsertOnSubmit(niveauRobot)
                            Next

                            Try
                                db.SubmitChanges()
                            Catch ex As Exception
                                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                                DiscardInsertsAndDeletes()
                            End Try

                            EcritLog("Tableau nb jours")
                            ' Robot product rows are written for every product of each of the five
                            ' entries, with no check for duplicate codes. Robot is True and Niveau
                            ' is i + 1, so entry 0 is stored as level 1.
                            For i = 0 To 4
                                For Each produitNbJours In etape.ListeNiveauCINbJours(i).Donnees.ListeProduitCalcul
                                    Dim produitCalculDB As New ProduitCalcul()
                                    produitCalculDB.CopyFrom(produitNbJours)
                                    produitCalculDB.Code_calcul = rationCible.Code_calcul
                                    produitCalculDB.Code_user = CODE_TECHNICIEN_BASE
                                    produitCalculDB.Code_region_user = CODE_REGION_BASE
                                    produitCalculDB.Code_etape_calcul = etape.Code_etape_calcul
                                    produitCalculDB.Robot = True
                                    produitCalculDB.Niveau = i + 1
                                    produitCalculDB.Statut = 1
                                    produitCalculDB.ProduitX = Nothing
                                    produitCalculDB.ProduitCalculInfoX = Nothing
                                    produitCalculDB.CalculX = Nothing
                                    produitCalculDB.ListeNutrimentsProduit = Nothing
                                    produitCalculDB.GroupeProduitX = Nothing
                                    produitCalculDB.Numero_ordre = produitNbJours.Numero_ordre
                                    db.ProduitCalcul.InsertOnSubmit(produitCalculDB)
                                    If Not listeCodeProduitAConserver.Contains(produitCalculDB.Code_produit) Then
                                        listeCodeProduitAConserver.Add(produitCalculDB.Code_produit)
                                    End If
                                Next
                            Next
                            Try
                                db.SubmitChanges()

                            Catch ex As Exception
                                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                                DiscardInsertsAndDeletes()
                            End Try
                        End If
                    End If
#End Region

            End Select
        Next

        '_____________________ Rationement ________________________
        EcritLog("plan rationnement")
        ' The rationing plan is written only for the main ration. For each distinct CodeNiveauCI,
        ' the products come from that line's own ration, at its current step. They are written
        ' once per product code, under step code etape85, with Niveau set to the line's level,
        ' group 0, and numbering that advances only when a row is inserted.
        If Not estRationAlternative And Not estRationFinEngraissement Then
            Dim codeNiveauCICree As New List(Of Integer)
            If Not IsNothing(TableauRationnement) Then
                For Each ligne In TableauRationnement.ListeLignes
                    If Not codeNiveauCICree.Contains(ligne.CodeNiveauCI) Then
                        Dim codeProduitCree As New List(Of Integer)
                        EcritLog(ligne.CodeNiveauCI)
                        Dim i As Integer = 1
                        For Each produitLigne As ProduitCalcul In ligne.RationLigne.EtapeEnCours.Donnees.ListeProduitCumulee
                            If Not codeProduitCree.Contains(produitLigne.Code_produit) Then
                                Dim produitCalculDB As New ProduitCalcul()
                                produitCalculDB.CopyFrom(produitLigne)

                                produitCalculDB.Code_calcul = rationCible.Code_calcul
                                produitCalculDB.Code_user = CODE_TECHNICIEN_BASE
                                produitCalculDB.Code_region_user = CODE_REGION_BASE
                                produitCalculDB.Code_etape_calcul = Declarations.CodesEtapesCalcul.etape85
                                produitCalculDB.Niveau = ligne.CodeNiveauCI
                                produitCalculDB.Numero_ordre = i
                                produitCalculDB.Robot = False
                                produitCalculDB.Code_groupe_produit = 0
                                produitCalculDB.Statut = 1
                                produitCalculDB.GroupeProduitX = Nothing
                                produitCalculDB.ProduitX = Nothing

                                produitCalculDB.CalculX = Nothing
                                produitCalculDB.ProduitCalculInfoX = Nothing
                                produitCalculDB.ProduitCalculInfoX = Nothing
                                produitCalculDB.ListeNutrimentsProduit = Nothing
                                db.ProduitCalcul.InsertOnSubmit(produitCalculDB)
                                codeProduitCree.Add(produitLigne.Code_produit)
                                EcritLog(produitCalculDB.Code_produit)
                                If Not listeCodeProduitAConserver.Contains(produitCalculDB.Code_produit) Then
                                    listeCodeProduitAConserver.Add(produitCalculDB.Code_produit)
                                End If
                                i = i + 1
                            End If
                        Next
                        codeNiveauCICree.Add(ligne.CodeNiveauCI)
                    End If
                Next
            End If
            ' The submit also runs when TableauRationnement is Nothing; in that case this block
            ' has added nothing to it.
            Try
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                DiscardInsertsAndDeletes()

            End Try
        End If
        '______________________________________________________

        Stopwatch.ShowTimer()
        '........Produit_calcul_info
        For Each produitInfo As ProduitCalculInfo In rationCible.ListeProduitCalculInfo
            ' Product info is stored only for entries attached to at least one step. The in-memory
            ' entry then gets the target's calculation code.
            If produitInfo.ListeEtapes.Count > 0 Then
                Dim calculProduitCalInfo As New ProduitCalculInfo()

                calculProduitCalInfo.CopyFrom(produitInfo)
                calculProduitCalInfo.Code_calcul = rationCible.Code_calcul
                calculProduitCalInfo.Code_user = CODE_TECHNICIEN_BASE
                calculProduitCalInfo.Code_region_user = CODE_REGION_BASE
                calculProduitCalInfo.CalculX = Nothing
                calculProduitCalInfo.IngestibiliteX = Nothing
                calculProduitCalInfo.ProduitX = Nothing
                calculProduitCalInfo.Statut = 1
                db.ProduitCalculInfo.InsertOnSubmit(calculProduitCalInfo)
                produitInfo.Code_calcul = rationCible.Code_calcul
            End If
        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try

        EcritLog("Date derniere utilisation")
        ' Stamps the last-use date on every product written above, but only on products owned by
        ' the current technician and region; products owned by anyone else are left unchanged.
        Dim listeProduit As List(Of Produit) = (From source As Produit In db.Produit Where (listeCodeProduitAConserver.Contains(source.Code_produit) And
                            (source.Code_user = CODE_TECHNICIEN_BASE And
                             source.Code_region_user = CODE_REGION_BASE)) Select source).ToList()

        For Each produitUtilise In listeProduit
            produitUtilise.Date_derniere_utilisation = DateTime.Now
        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try

        EcritLog("NutrimentProduitCalcul")
        For Each nutrimentEnCours In rationCible.ListeNutrimentsEnCours
            ' Per-product nutrient values are stored only for products that were actually written
            ' in one of the product blocks above.
            If listeCodeProduitAConserver.Contains(nutrimentEnCours.Code_produit) Then
                Dim nutrimentProduitCalculDB = New NutrimentProduitCalcul()
                nutrimentProduitCalculDB.Code_calcul = rationCible.Code_calcul
                nutrimentProduitCalculDB.Code_nutriment = nutrimentEnCours.Code_nutriment
                nutrimentProduitCalculDB.Code_produit = nutrimentEnCours.Code_produit
                nutrimentProduitCalculDB.Ms = nutrimentEnCours.Ms
                nutrimentProduitCalculDB.Valeur = nutrimentEnCours.Valeur
                nutrimentProduitCalculDB.Code_user = CODE_TECHNICIEN_BASE
                nutrimentProduitCalculDB.Code_region_user = CODE_REGION_BASE
                nutrimentProduitCalculDB.Statut = 1
                db.NutrimentProduitCalcul.InsertOnSubmit(nutrimentProduitCalculDB)
                nutrimentEnCours.Code_calcul = rationCible.Code_calcul
            End If
        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try
        Stopwatch.ShowTimer()
        '.........Les Indicateurs
        EcritLog("IndicateurCalcul")
        ' Indicator rows are copied one to one from ListeIndicateurASauvegarder, keeping their
        ' step, level and robot keys, with Statut set to 1.
        For Each CleIndicateur In rationCible.IndicateurViewModel.ListeIndicateurASauvegarder
            Dim indicateur = New IndicateurCalcul()
            indicateur.Code_calcul = rationCible.Code_calcul
            indicateur.Code_indicateur = CleIndicateur.Code_indicateur
            indicateur.Code_user = CODE_TECHNICIEN_BASE
            indicateur.Code_region_user = CODE_REGION_BASE
            indicateur.Code_etape_calcul = CleIndicateur.Code_etape_calcul
            indicateur.Niveau = CleIndicateur.Niveau
            indicateur.Robot = CleIndicateur.Robot
            indicateur.Valeur = CleIndicateur.Valeur
            indicateur.Statut = 1
            db.IndicateurCalcul.InsertOnSubmit(indicateur)
        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try
        Stopwatch.ShowTimer()

        '.........Indicateurs economique
        EcritLog("IndicateurEconomiqueCalcul")
        ' Economic indicator lines are copied the same way. A failure here is logged through
        ' ErrorWithoutMessage, whereas the other batches use ErrorMessage.
        For Each indicateur As CalculLigneIndicateurEconomique In rationCible.IndicateurEconomiqueViewModel.ListeIndicateurEconomiqueASauvegarder
            Dim indicateurEconomiquecalcul = New CalculLigneIndicateurEconomique
            indicateurEconomiquecalcul.Code_calcul = rationCible.Code_calcul
            indicateurEconomiquecalcul.Code_ligne_indicateur_economique = indicateur.Code_ligne_indicateur_economique
            indicateurEconomiquecalcul.Code_user = CODE_TECHNICIEN_BASE
            indicateurEconomiquecalcul.Code_region_user = CODE_REGION_BASE
            indicateurEconomiquecalcul.Valeur = indicateur.Valeur
            indicateurEconomiquecalcul.Code_etape_calcul = indicateur.Code_etape_calcul
            indicateurEconomiquecalcul.Niveau = indicateur.Niveau
            indicateurEconomiquecalcul.Robot = indicateur.Robot
            indicateurEconomiquecalcul.Statut = 1
            db.CalculLigneIndicateurEconomique.InsertOnSubmit(indicateurEconomiquecalcul)
        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try

        EcritLog("ListeApportBesoin")
        ' Supply and need rows are copied one per entry, keyed by nutrient, step, level and robot
        ' flag.
        For Each apportBesoin As CalculApportBesoin In rationCible.ListeApportBesoinASauvegarder
            Dim apportBesoinCalcul = New CalculApportBesoin()
            apportBesoinCalcul.Code_calcul = rationCible.Code_calcul
            apportBesoinCalcul.Code_nutriment = apportBesoin.Code_nutriment
            apportBesoinCalcul.Code_user = CODE_TECHNICIEN_BASE
            apportBesoinCalcul.Code_region_user = CODE_REGION_BASE
            apportBesoinCalcul.Apport = apportBesoin.Apport
            apportBesoinCalcul.Besoin = apportBesoin.Besoin
            apportBesoinCalcul.Code_etape_calcul = apportBesoin.Code_etape_calcul
            apportBesoinCalcul.Niveau = apportBesoin.Niveau
            apportBesoinCalcul.Robot = apportBesoin.Robot
            apportBesoinCalcul.Statut = 1
            db.CalculApportBesoin.InsertOnSubmit(apportBesoinCalcul)
        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try

        EcritLog("QuantiteCalcul")
        For Each quantite In rationCible.ListeQuantiteCalcul
            Dim quantiteCalculDB As New QuantiteCalcul()
            quantiteCalculDB.Code_calcul = rationCible.Code_calcul
            quantiteCalculDB.Code_produit = quantite.Code_produit
            quantiteCalculDB.Code_user = CODE_TECHNICIEN_BASE
            quantiteCalculDB.Code_region_user = CODE_REGION_BASE
            quantiteCalculDB.Quantite_MB = quantite.Quantite_MB
            quantiteCalculDB.Quantite_MS = quantite.Quantite_MS
            ' Val reads the leading number of the ingestibility code before CInt converts it; for
            ' example "12" gives 12, and text with no leading digits gives 0.
            quantiteCalculDB.Code_ingestibilite = CInt(Val(quantite.Code_ingestibilite))
            quantiteCalculDB.Statut = 1
            db.QuantiteCalcul.InsertOnSubmit(quantiteCalculDB)
        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
        End Try

        EcritLog("NutrimentCalcul")
        '.........Nutriment_calcul
        For Each etape In rationCible.ListeEtapesCalcul
            Select Case etape.Numero
                ' Per-level nutrients are written only for the main ration, skipping level -8.
                ' Unlike the product block, repeated level codes are not filtered here, and each
                ' level is submitted as its own batch.
                Case 7, 8  'Besoins Unitaires
                    EcritLog(CStr(etape.Numero))
                    If Not estRationAlternative And Not estRationFinEngraissement Then
                        For Each niveau In etape.ListeNiveauCI
                            If Not (niveau.Code_niveau_CI = -8) Then 'Pas B12
                                For Each nutrimentNiveaCI In niveau.Donnees.ListeNutrimentsEtapeEnCours
                                    Dim nutrimentNiveauCIDB = New NutrimentCalcul()
                                    nutrimentNiveauCIDB.Code_calcul = rationCible.Code_calcul
                                    nutrimentNiveauCIDB.Code_nutriment = nutrimentNiveaCI.Code_nutriment
                                    nutrimentNiveauCIDB.Code_user = CODE_TECHNICIEN_BASE
                                    nutrimentNiveauCIDB.Code_region_user = CODE_REGION_BASE
                                    nutrimentNiveauCIDB.Valeur = nutrimentNiveaCI.Valeur
                                    nutrimentNiveauCIDB.Niveau = niveau.Code_niveau_CI
                                    nutrimentNiveauCIDB.Robot = False 'Pas robot
                                    nutrimentNiveauCIDB.Code_etape_calcul = etape.Code_etape_calcul
                                    nutrimentNiveauCIDB.NutrimentX = Nothing
                                    nutrimentNiveauCIDB.Statut = 1
                                    db.NutrimentCalcul.InsertOnSubmit(nutrimentNiveauCIDB)
                                    nutrimentNiveaCI.Code_calcul = rationCible.Code_calcul
                                Next
                                Try
                                    db.SubmitChanges()
                                Catch ex As Exception
                                    Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                                    DiscardInsertsAndDeletes()
                                End Try
                            End If

                        Next
                        '............Robot
                        If Not IsNothing(etape.ListeNiveauCINbJours) AndAlso etape.ListeNiveauCINbJours.Count > 0 Then
                            EcritLog("Tableau nb jours")
                            ' Robot nutrients take Niveau from each entry's own Code_niveau_CI,
                            ' whereas the robot product rows above use i + 1.
                            For i = 0 To 4
                                For Each nutrimentNiveauCI In etape.ListeNiveauCINbJours(i).Donnees.ListeNutrimentsEtapeEnCours
                                    Dim nutrimentRobotCalculDB = New NutrimentCalcul()
                                    nutrimentRobotCalculDB.Code_calcul = rationCible.Code_calcul
                                    nutrimentRobotCalculDB.Code_nutriment = nutrimentNiveauCI.Code_nutriment
                                    nutrimentRobotCalculDB.Code_user = CODE_TECHNICIEN_BASE
                                    nutrimentRobotCalculDB.Code_region_user = CODE_REGION_BASE
                                    nutrimentRobotCalculDB.Valeur = nutrimentNiveauCI.Valeur
                                    nutrimentRobotCalculDB.Niveau = etape.ListeNiveauCINbJours(i).Code_niveau_CI
                                    nutrimentRobotCalculDB.Robot = True
                                    nutrimentRobotCalculDB.Code_etape_calcul = etape.Code_etape_calcul
                                    nutrimentRobotCalculDB.NutrimentX = Nothing
                                    nutrimentRobotCalculDB.Statut = 1
                                    db.NutrimentCalcul.InsertOnSubmit(nutrimentRobotCalculDB)
                                    nutrimentNiveauCI.Code_calcul = rationCible.Code_calcul
                                Next
                            Next
                            Try
                                db.SubmitChanges()
                            Catch ex As Exception
                                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                                DiscardInsertsAndDeletes()
                            End Try
                        End If
                    End If
                ' The ration-wide nutrient list is written once, with Niveau 0: under step 4.5
                ' when COURT_CIRCUIT or RationBiPhase is set, and under step 6 otherwise. The
                ' other step matching this Case writes nothing.
                Case 4.5, 6
                    Dim sauvegarde As Boolean = False
                    If COURT_CIRCUIT Or rationCible.RationBiPhase Then
                        If etape.Numero = 4.5 Then
                            sauvegarde = True
                        End If
                    Else
                        If etape.Numero = 6 Then
                            sauvegarde = True
                        End If
                    End If
                    If sauvegarde Then
                        For Each nutriment In rationCible.ListeNutrimentsCalcul
                            Dim nutrimentCalculDB = New NutrimentCalcul()
                            nutrimentCalculDB.Code_calcul = rationCible.Code_calcul
                            nutrimentCalculDB.Code_nutriment = nutriment.Code_nutriment
                            nutrimentCalculDB.Code_user = CODE_TECHNICIEN_BASE
                            nutrimentCalculDB.Code_region_user = CODE_REGION_BASE
                            nutrimentCalculDB.Valeur = nutriment.Valeur
                            nutrimentCalculDB.Niveau = 0
                            nutrimentCalculDB.Robot = False
                            nutrimentCalculDB.Code_etape_calcul = etape.Code_etape_calcul
                            nutrimentCalculDB.NutrimentX = Nothing
                            nutrimentCalculDB.Statut = 1
                            db.NutrimentCalcul.InsertOnSubmit(nutrimentCalculDB)
                            nutriment.Code_calcul = rationCible.Code_calcul
                        Next
                        Try
                            db.SubmitChanges()
                        Catch ex As Exception
                            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                            DiscardInsertsAndDeletes()
                        End Try
                    End If
            End Select
        Next
        EcritLog("CommentaireCalcul")
        '........Commentaire_calcul
        If Not IsNothing(rationCible.ListeCommentaires) Then
            ' Comments with empty text are skipped; each kept comment is stored with its block
            ' number.
            For Each commentaire As CommentaireCalcul In rationCible.ListeCommentaires
                If commentaire.Texte_commentaire <> "" Then
                    Dim commentaireCalculDB = New CommentaireCalcul()
                    commentaireCalculDB.Code_calcul = rationCible.Code_calcul
                    commentaireCalculDB.Code_user = CODE_TECHNICIEN_BASE
                    commentaireCalculDB.Code_region_user = CODE_REGION_BASE
                    commentaireCalculDB.No_bloc = commentaire.No_bloc
                    commentaireCalculDB.Texte_commentaire = commentaire.Texte_commentaire
                    commentaireCalculDB.Statut = 1
                    db.CommentaireCalcul.InsertOnSubmit(commentaireCalculDB)
                End If
            Next
            Try
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                DiscardInsertsAndDeletes()
            End Try
        End If

        ' The CDC is saved last, after all the calculation rows, with the target ration passed in.
        If Not IsNothing(rationCible.CdcEnCours) Then
            rationCible.CdcEnCours.Enregistrer(rationCible)
        End If

        ' Returns to the step the ration was on before the step-4 switch made at the start of the
        ' reinsertion.
        If dejaBackUp Then
            rationCible.SetEtapePrecedent()
        End If

        ' After the main save, the companions are saved in turn, end of fattening first and then
        ' the alternative. Each is first prepared by its Init method, and then saved by a call
        ' with its flag set. That call skips the question and the deletion of companions, steps 7
        ' and 8, the rationing plan, and any further recursion.
        If Not estRationAlternative And Not estRationFinEngraissement Then
            If Not IsNothing(RationFinEngraissement) Then
                InitRationFinEngraissementSauvegarde()
                SauvegarderRation(effetEnvironnement, False, True)
            End If
            If Not IsNothing(RationAlternative) Then
                InitRationAlternativeSauvegarde()
                SauvegarderRation(effetEnvironnement, True)
            End If
        End If

        ' Shows the last section timing and the total time started at the top of this call.
        Stopwatch.ShowTimer()
        Stopwatch.ShowTimerAll()
    End Sub
#End Region

End Class
