
' Stores, reads and deletes a calculation's specification header (an EvremexCDC row) and its child
' rows of nutrient bounds and regional products, using the shared db context, plus raw SQL through
' myBaseConnector for deletion. A save starts with Enregistrer, which inserts the header under the
' key the caller supplies, and the Sauvegarder methods then insert child rows carrying that same
' Code_evremex_CDC. Loading mirrors this: ChargerCDC or ChargerCDCParProduit finds the header, and
' its key drives the ChargerListe queries. Reads and writes are scoped to
' Declarations.CODE_TECHNICIEN_BASE and CODE_REGION_BASE, while deletion uses the user and region
' passed in. Every method catches any exception, logs it and sends the log; functions then return
' False or Nothing, and subs return normally.
Namespace BaseRepository
Public Class CDCCalculRepository

    ''' <summary>
    ''' Finds every header for the calculation, user and region, then for each one deletes its
    ''' regional product rows, then its nutrient rows, and finally the header itself, so child rows
    ''' go before their parent. Returns True even when no header matches, and returns False only
    ''' when an exception reaches the catch.
    ''' </summary>
    Friend Shared Function SupprimerCDCSQL(ByVal codeCalcul As Integer, ByVal code_user As Integer, ByVal code_region_user As Integer) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            Dim query As List(Of EvremexCDC) = (From source As EvremexCDC In db.EvremexCDC _
                                             Where source.Code_calcul = codeCalcul _
                                             And source.Code_user = code_user _
                                             And source.Code_region_user = code_region_user _
                                             Select source).ToList()

            For Each evremexCDC As EvremexCDC In query
                Dim idCDC As Integer = evremexCDC.Code_evremex_CDC
                ' With idCDC 12, code_user 3 and code_region_user 1, the text sent is: Delete from
                ' EVREMEX_CDC_PRODUIT_REGIONAL where Code_evremex_cdc = 12 And Code_user = 3 And
                ' Code_region_user = 1.
                myBaseConnector.LanceRequete("Delete from " + "EVREMEX_CDC_PRODUIT_REGIONAL" + " where " + "Code_evremex_cdc" + " = " + CStr(idCDC) + " And " + "Code_user" + " = " + CStr(code_user) + " And " + "Code_region_user" + " = " + CStr(code_region_user))
                myBaseConnector.LanceRequete("Delete from " + "EVREMEX_CDC_NUTRIMENT" + " where " + "Code_evremex_cdc" + " = " + CStr(idCDC) + " And " + "Code_user" + " = " + CStr(code_user) + " And " + "Code_region_user" + " = " + CStr(code_region_user))
                myBaseConnector.LanceRequete("Delete from " + "EVREMEX_CDC" + " where " + "Code_evremex_cdc" + " = " + CStr(idCDC) + " And " + "Code_user" + " = " + CStr(code_user) + " And " + "Code_region_user" + " = " + CStr(code_region_user))

            Next
            Return True

        Catch ex As Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return False

        End Try


    End Function


    ''' <summary>
    ''' Builds a fresh header rather than inserting the argument. It copies only the calculation,
    ''' regional CDC, product and dosage fields, plus the four tariff codes read from TarifEnCours,
    ''' and takes the owner fields from the base constants. If TarifEnCours or any of its four
    ''' sub-objects is Nothing, the property access throws, and the method logs the error and
    ''' returns False without inserting.
    ''' </summary>
    Friend Shared Function Enregistrer(ByVal evremexCDC As EvremexCDC) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            'EvremexCDC
            Dim newCDC As EvremexCDC = New EvremexCDC
            ' The key is taken from the caller, not generated here, so the child rows saved
            ' afterwards can use the same Code_evremex_CDC.
            newCDC.Code_evremex_CDC = evremexCDC.Code_evremex_CDC
            newCDC.CDC_ration = True
            newCDC.Code_calcul = evremexCDC.Code_calcul
            newCDC.Code_user = Declarations.CODE_TECHNICIEN_BASE
            newCDC.Code_region_user = Declarations.CODE_REGION_BASE

            newCDC.Code_evremex_CDC_regional = evremexCDC.Code_evremex_CDC_regional
            newCDC.Code_evremex_presentation_regional = evremexCDC.TarifEnCours.PresentationX.Code_evremex_presentation_regional
            newCDC.Code_evremex_conditionnement_regional = evremexCDC.TarifEnCours.ConditionnementX.Code_evremex_conditionnement_regional
            newCDC.Code_evremex_tonnage_regional = evremexCDC.TarifEnCours.TonnageX.Code_evremex_tonnage_regional
            newCDC.Code_evremex_zone_regional = evremexCDC.TarifEnCours.ZoneX.Code_evremex_zone_regional
            newCDC.Date_creation = DateTime.Now

            newCDC.Posologie = evremexCDC.Posologie
            newCDC.Code_produit = evremexCDC.Code_produit

            db.EvremexCDC.InsertOnSubmit(newCDC)
            ' Child rows saved later refer to this header's key, so calling the Sauvegarder
            ' methods before this submit succeeds would leave child rows pointing at a header that
            ' is not yet stored.
            db.SubmitChanges()

            Return True

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return False

        End Try


    End Function


    ''' <summary>
    ''' Inserts one product row per entry, each flagged Produit_CDC = True; ChargerListeProduits
    ''' reads these rows back, not ChargerListeMP. A Nothing list makes the For Each throw, and
    ''' because this is a Sub the caller gets no failure signal beyond the log.
    ''' </summary>
    Friend Shared Sub SauvegarderListeMP(ByVal evremexCDC As EvremexCDC, ByVal listeProduitChoisi As List(Of EvremexCDCRegionalProduitRegional))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            For Each prodReg As EvremexCDCRegionalProduitRegional In listeProduitChoisi
                'EvremexCDCProduitRegional
                Dim newMP As EvremexCDCProduitRegional = New EvremexCDCProduitRegional
                newMP.Code_evremex_CDC = evremexCDC.Code_evremex_CDC
                newMP.Code_produit_regional = prodReg.Code_produit_regional
                newMP.Code_user = Declarations.CODE_TECHNICIEN_BASE
                newMP.Code_region_user = Declarations.CODE_REGION_BASE
                newMP.Libelle = prodReg.Libelle
                newMP.Produit_CDC = True
                newMP.Quantite = prodReg.Quantite
                db.EvremexCDCProduitRegional.InsertOnSubmit(newMP)
            Next
            ' The loop only queues inserts, and this single SubmitChanges sends them all together,
            ' so an empty list submits nothing new.
            db.SubmitChanges()

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

        End Try


    End Sub


    ''' <summary>
    ''' Inserts the entries that have a positive coefficient as rows flagged Produit_CDC = False,
    ''' which ChargerListeMP reads back. Unlike SauvegarderListeMP, a Nothing list is skipped
    ''' without error.
    ''' </summary>
    Friend Shared Sub SauvegarderListeProduits(ByVal evremexCDC As EvremexCDC, ByVal listeMP As List(Of ProduitRegional))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            If Not IsNothing(listeMP) Then

                For Each mp As ProduitRegional In listeMP

                    ' Val parses the coefficient's leading numeric text. A value such as 2.5 is
                    ' kept, while 0, a negative value, or text with no leading number yields 0 or
                    ' less, and the entry is skipped. Quantite receives Coeff itself, not the
                    ' parsed number.
                    If Val(mp.Coeff) > 0 Then

                        'EvremexCDCProduitRegional
                        Dim newMP As EvremexCDCProduitRegional = New EvremexCDCProduitRegional
                        newMP.Code_evremex_CDC = evremexCDC.Code_evremex_CDC
                        newMP.Code_produit_regional = mp.Code_produit_regional
                        newMP.Code_user = Declarations.CODE_TECHNICIEN_BASE
                        newMP.Code_region_user = Declarations.CODE_REGION_BASE
                        newMP.Libelle = mp.Nom
                        newMP.Produit_CDC = False
                        newMP.Quantite = mp.Coeff
                        db.EvremexCDCProduitRegional.InsertOnSubmit(newMP)

                    End If

                Next
                db.SubmitChanges()

            End If

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

        End Try


    End Sub


    ''' <summary>
    ''' Stores nutrient bounds only for entries where Mini or Maxi is set; an entry with both
    ''' Nothing produces no row. A Nothing list makes the For Each throw, which is logged and
    ''' otherwise swallowed.
    ''' </summary>
    Friend Shared Sub SauvegarderListeNutriments(ByVal evremexCDC As EvremexCDC, ByVal listeNutriments As List(Of EvremexCDCNutrimentCommun))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try


            For Each nutri As EvremexCDCNutrimentCommun In listeNutriments

                'EvremexCDCNutriment
                If Not IsNothing(nutri.Mini) OrElse Not IsNothing(nutri.Maxi) Then

                    Dim newNutriment As EvremexCDCNutriment = New EvremexCDCNutriment
                    newNutriment.Code_evremex_CDC = evremexCDC.Code_evremex_CDC
                    newNutriment.Code_nutriment = nutri.Code_nutriment
                    newNutriment.Code_user = Declarations.CODE_TECHNICIEN_BASE
                    newNutriment.Code_region_user = Declarations.CODE_REGION_BASE
                    newNutriment.Mini = nutri.Mini
                    newNutriment.Maxi = nutri.Maxi
                    db.EvremexCDCNutriment.InsertOnSubmit(newNutriment)

                End If

            Next
            db.SubmitChanges()

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

        End Try


    End Sub


    ''' <summary>
    ''' Returns the single header for the ration's calculation under the base technician and region.
    ''' SingleOrDefault yields Nothing when none matches and throws when several do. That throw is
    ''' caught and also returns Nothing, so the caller can tell the cases apart only through the
    ''' log.
    ''' </summary>
    Friend Shared Function ChargerCDC(ByVal ration As Ration) As EvremexCDC

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            Dim query As EvremexCDC = (From source As EvremexCDC In db.EvremexCDC _
                                             Where source.Code_calcul = ration.Code_calcul _
                                             And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                             And source.Code_region_user = Declarations.CODE_REGION_BASE _
                                             Select source).SingleOrDefault()

            Return query

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return Nothing

        End Try


    End Function


    ''' <summary>
    ''' Returns every nutrient row for the header's key. A Nothing cdc throws when its key is read,
    ''' so the caller gets Nothing rather than an empty list.
    ''' </summary>
    Friend Shared Function ChargerListeNutriments(ByVal cdc As EvremexCDC) As List(Of EvremexCDCNutriment)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            Dim query As List(Of EvremexCDCNutriment) = (From source As EvremexCDCNutriment In db.EvremexCDCNutriment _
                                             Where source.Code_evremex_CDC = cdc.Code_evremex_CDC _
                                             And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                             And source.Code_region_user = Declarations.CODE_REGION_BASE _
                                             Select source).ToList()

            Return query

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return Nothing

        End Try


    End Function


    ''' <summary>
    ''' Reads only rows flagged Produit_CDC = True, which are the ones written by
    ''' SauvegarderListeMP.
    ''' </summary>
    Friend Shared Function ChargerListeProduits(ByVal cdc As EvremexCDC) As List(Of EvremexCDCProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            Dim query As List(Of EvremexCDCProduitRegional) = (From source As EvremexCDCProduitRegional In db.EvremexCDCProduitRegional _
                                             Where source.Code_evremex_CDC = cdc.Code_evremex_CDC _
                                             And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                             And source.Code_region_user = Declarations.CODE_REGION_BASE _
                                             And source.Produit_CDC = True _
                                             Select source).ToList()

            Return query

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return Nothing

        End Try


    End Function


    ''' <summary>
    ''' Reads only rows flagged Produit_CDC = False, written by SauvegarderListeProduits, so this
    ''' list and ChargerListeProduits never share a row for the same header.
    ''' </summary>
    Friend Shared Function ChargerListeMP(ByVal cdc As EvremexCDC) As List(Of EvremexCDCProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            Dim query As List(Of EvremexCDCProduitRegional) = (From source As EvremexCDCProduitRegional In db.EvremexCDCProduitRegional _
                                             Where source.Code_evremex_CDC = cdc.Code_evremex_CDC _
                                             And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                             And source.Code_region_user = Declarations.CODE_REGION_BASE _
                                             And source.Produit_CDC = False _
                                             Select source).ToList()

            Return query

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return Nothing

        End Try


    End Function


    ''' <summary>
    ''' Finds the header by product code instead of by calculation, with the same single-match rule
    ''' as ChargerCDC.
    ''' </summary>
    Friend Shared Function ChargerCDCParProduit(ByVal produit As Produit) As EvremexCDC

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            ' This local context shadows the shared db. The returned entity therefore comes from a
            ' separate context that is disposed on return, not from the one the other methods
            ' query and track.
            Using db As Baseminenix = New Baseminenix

                Dim query As EvremexCDC = (From source As EvremexCDC In db.EvremexCDC _
                                                 Where source.Code_produit = produit.Code_produit _
                                                 And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                 And source.Code_region_user = Declarations.CODE_REGION_BASE _
                                                 Select source).SingleOrDefault()

                Return query

            End Using

        Catch ex As System.Exception

            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return Nothing

        End Try


    End Function


End Class
End Namespace
