''' <summary>
''' Keeps the plan being edited as two ITK objects: a working copy for the screen (_itkEnCours) and
''' the object that goes to the database (_itkSource). CreateNewITK, OpenITK or CloneITK set up this
''' pair before anything else is called. AjouterITK or ModifierITK copy the working copy into the
''' source and submit it through the db context. AjouterITK also gives the working copy its new
''' code, and every later write or read of comments, Eolia products, rations, quantities and
''' transitions uses that code to tie its rows to the plan. Most queries are limited to the base
''' technician and region constants. Most methods log an error and discard pending changes through
''' GestionBase instead of throwing, so callers see a failure only through a False, Nothing or empty
''' result.
''' </summary>
Public Class ITKViewModel
    ''' <summary>
    ''' _itkEnCours is the copy the user edits, and _itkSource is the object that reaches db. They
    ''' are kept separate so that edits stay off the stored object until AjouterITK or ModifierITK
    ''' copies them across.
    ''' </summary>
    Private _itkEnCours, _itkSource As ITK

    Public Property ITKEnCours() As ITK
        Get
            Return _itkEnCours
        End Get
        Set(ByVal value As ITK)
            ' The field is replaced only when FunctionsApplication.IsEquals reports the two values
            ' as different; otherwise the current reference is kept.
            If Not FunctionsApplication.IsEquals(_itkEnCours, value) Then _itkEnCours = value
        End Set
    End Property

    Public Property ITKSource() As ITK
        Get
            Return _itkSource
        End Get
        Set(ByVal value As ITK)
            ' Same guarded assignment as ITKEnCours. Note that AjouterITK and ModifierITK write
            ' into whatever object this property holds at that moment.
            If Not FunctionsApplication.IsEquals(_itkSource, value) Then _itkSource = value
        End Set
    End Property

#Region "Actions bouton"

    ''' <summary>
    ''' Starts a blank plan. Both objects are new, so AjouterITK inserts it as a new record and
    ''' nothing existing is touched.
    ''' </summary>
    Public Function CreateNewITK() As ITK
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        _itkEnCours = New ITK
        _itkSource = New ITK
        CreateNewITK = _itkEnCours

    End Function

    Public Function OpenITK(ByVal itkChoisi As ITK) As ITK
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        _itkEnCours = New ITK
        ' The chosen object itself becomes the source, and the screen gets a separate copy.
        ' ModifierITK later copies the edits back into this same object before SubmitChanges, so
        ' the update reaches the database through the object passed in here.
        _itkSource = itkChoisi
        _itkEnCours.CopyFrom(_itkSource)
        OpenITK = _itkEnCours

    End Function

    ''' <summary>
    ''' Copies the chosen plan into the working copy but gives it a blank source. Saving therefore
    ''' goes through AjouterITK as a new record with its own code, and the chosen plan is left as it
    ''' was.
    ''' </summary>
    Public Function CloneITK(ByVal itkChoisi As ITK) As ITK
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        _itkEnCours = New ITK
        _itkSource = New ITK
        _itkEnCours.CopyFrom(itkChoisi)

        CloneITK = _itkEnCours

    End Function

#End Region

#Region "Ajout en base"

    ''' <summary>
    ''' Must succeed before any Ajouter… or Charger… method that reads ITKEnCours.Code_itk, because
    ''' this is where the plan gets its code. The working copy keeps the new code, date and status
    ''' even when the insert fails.
    ''' </summary>
    Public Function AjouterITK() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ITKEnCours.Code_itk = GestionDonnees.NewCode("ITK")
            ITKEnCours.Date_creation = Date.Now
            ITKEnCours.Statut = Declarations.StatutEnregistrement.ATransferer
            ' The working copy is stamped first and then copied, so both objects carry the same
            ' code, creation date and status.
            ITKSource.CopyFrom(ITKEnCours)
            ITKSource.Type_itkX = Nothing
            ' The breeder association is looked up by the copied Code_eleveur within the base
            ' technician and region. FirstOrDefault leaves it Nothing when no breeder matches, and
            ' the type association is cleared just above.
            ITKSource.EleveurX = (From source In db.Eleveur
                             Where source.Code_eleveur = ITKEnCours.Code_eleveur And source.Code_user = CODE_TECHNICIEN_BASE _
                                            And source.Code_region = CODE_REGION_BASE Select source).FirstOrDefault

            db.ITK.InsertOnSubmit(ITKSource)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Drops the pending insert of ITKSource (and any other pending insert or delete) so
            ' that a later SubmitChanges does not retry it.
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' An empty text inserts nothing, but SubmitChanges still runs and flushes whatever else is
    ''' pending on db. Failures are only logged, because this Sub returns nothing.
    ''' </summary>
    Public Sub AjouterCommentaires(ByVal textCommentaire As String, ByVal noBloc As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            If Not textCommentaire = "" Then
                Dim commentaireITK As New CommentaireITK With {.Code_ITK = ITKEnCours.Code_itk, .Code_user = Declarations.CODE_TECHNICIEN_BASE,
                                         .Code_region_user = Declarations.CODE_REGION_BASE, .No_bloc = noBloc, .Texte_commentaire = textCommentaire,
                                         .Statut = Declarations.StatutEnregistrement.ATransferer}
                db.CommentaireITK.InsertOnSubmit(commentaireITK)
            End If

            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

#End Region

#Region "Modifications en base"

    Public Function ModifierITK() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Status and edits are copied into ITKSource before submitting. On failure only
            ' pending updates are discarded, which matches the fact that this method only updates.
            ITKEnCours.Statut = Declarations.StatutEnregistrement.AModifier
            ITKSource.CopyFrom(ITKEnCours)

            db.SubmitChanges()

            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardUpdates()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the comment stored for the current plan and block. If there is none, SingleOrDefault
    ''' gives Nothing, not "". If two comments match, it throws, and the catch returns "" instead.
    ''' </summary>
    Public Function ChargeCommentaires(noBloc As Integer) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Return (From com In db.CommentaireITK Where com.Code_ITK = ITKEnCours.Code_itk _
                     And com.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                     And com.Code_region_user = Declarations.CODE_REGION_BASE And com.No_bloc = noBloc
                      Select com.Texte_commentaire).SingleOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            Return ""
        End Try
    End Function

#End Region

#Region "Produits eolia"

    ''' <summary>
    ''' Default Eolia products for a step, filtered by base region and country rather than by
    ''' technician, unlike the per-plan reads. Returns Nothing on error, so callers must test for
    ''' it.
    ''' </summary>
    Public Function InitialiserListesEolia(codeEtape As Integer) As List(Of ProduitEolia)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Return (From eo In db.ProduitEoliaEtapeITK
                Where eo.Par_defaut = True And eo.Code_etape_itk = codeEtape _
                And eo.Code_region = CODE_REGION_BASE And eo.Code_pays = CODE_PAYS_BASE
                     Select eo.ProduitX).ToList

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Eolia products already saved for the current plan at this step, as inserted by the two
    ''' AjouterProduitsEolia… methods.
    ''' </summary>
    Public Function ChargerListesEolia(codeEtape As Integer) As List(Of ProduitEolia)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Return (From eo In db.ProduitEoliaITK
             Where eo.Code_ITK = ITKEnCours.Code_itk And eo.Code_user = Declarations.CODE_TECHNICIEN_BASE _
             And eo.Code_region_user = Declarations.CODE_REGION_BASE And eo.Code_etape_itk = codeEtape
                     Select eo.ProduitX).ToList

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            Return Nothing
        End Try
    End Function

#End Region

#Region "Rations"

    ''' <summary>
    ''' Candidate rations for the plan's breeder and the given production codes. The work is done by
    ''' CalculRepository, and any error turns into Nothing.
    ''' </summary>
    Public Function InitialiserListeRation(listeCodesProduction As List(Of Integer)) As List(Of Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Return CalculRepository.GetListeCalculsEleveurProduction(ITKEnCours.Code_eleveur, listeCodesProduction, False, False)
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

#End Region

#Region "Suppression en base"

    ''' <summary>
    ''' Child rows of the plan are removed first, in this fixed order, each batch with its own
    ''' SubmitChanges, and the plan row goes last. Every child step catches its own errors, so a
    ''' failure in one does not stop the others or the final delete.
    ''' </summary>
    Shared Sub SupprimerITK(itk As ITK)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Suppression de la base elle même
        SupprimerCommentaires(itk)
        SupprimerCalculITK(itk)
        SupprimerProduitsEolia(itk)
        SupprimerQuantiteProduitsITK(itk)
        SupprimerTransitionITK(itk)
        SupprimerCommentaireSevrageITK(itk)

        Try
            ' Besides code, technician and region, the row must have a creation time inside a
            ' one-second window starting at the given plan's Date_creation. For example,
            ' 10:15:30.400 matches rows from 10:15:30.400 up to but not including 10:15:31.400. A
            ' Nothing date or no match throws, and the catch below logs it.
            Dim itkASuppr = (From it In db.ITK
                         Where it.Code_itk = itk.Code_itk _
                             And it.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                             And it.Code_region_user = Declarations.CODE_REGION_BASE _
                             And it.Date_creation >= itk.Date_creation And it.Date_creation < itk.Date_creation.Value.AddSeconds(1)).First

            db.ITK.DeleteOnSubmit(itkASuppr)

            db.SubmitChanges()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Each Supprimer… helper follows the same pattern: select the plan's rows for the base
    ''' technician and region, mark each for deletion, then submit once. An error discards all
    ''' pending inserts and deletes on db, not only this helper's.
    ''' </summary>
    Shared Sub SupprimerCommentaires(itk As ITK)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            For Each comASuppr In (From com In db.CommentaireITK
                Where com.Code_ITK = itk.Code_itk _
                    And com.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                    And com.Code_region_user = Declarations.CODE_REGION_BASE
                    Select com)

                db.CommentaireITK.DeleteOnSubmit(comASuppr)

            Next

            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the rations linked to the plan, meaning the rows AjouterCalculITK wrote, not the
    ''' calculations themselves.
    ''' </summary>
    Shared Sub SupprimerCalculITK(itk As ITK)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            For Each calASuppr In (From cal In db.CalculITK
                             Where cal.Code_ITK = itk.Code_itk _
                             And cal.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                             And cal.Code_region_user = Declarations.CODE_REGION_BASE
                             Select cal)

                db.CalculITK.DeleteOnSubmit(calASuppr)

            Next

            db.SubmitChanges()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the Eolia product rows written by AjouterProduitsEoliaParametrage or
    ''' AjouterProduitsEoliaResultats.
    ''' </summary>
    Shared Sub SupprimerProduitsEolia(itk As ITK)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            For Each prodASuppr In (From prod In db.ProduitEoliaITK
                        Where prod.Code_ITK = itk.Code_itk _
                        And prod.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                        And prod.Code_region_user = Declarations.CODE_REGION_BASE
                        Select prod)

                db.ProduitEoliaITK.DeleteOnSubmit(prodASuppr)
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Removes every quantity cell of the plan, across all tables, steps and columns.
    ''' </summary>
    Shared Sub SupprimerQuantiteProduitsITK(itk As ITK)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            For Each quantASuppr In (From quant In db.QuantiteProduitITK
                               Where quant.Code_itk = itk.Code_itk _
                               And quant.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                               And quant.Code_region_user = Declarations.CODE_REGION_BASE
                               Select quant)

                db.QuantiteProduitITK.DeleteOnSubmit(quantASuppr)
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub


    ''' <summary>
    ''' Removes the transition rows that AjouterTransitionITK copied onto the plan.
    ''' </summary>
    Shared Sub SupprimerTransitionITK(itk As ITK)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            For Each transASuppr In (From trans In db.TransitionITK
                               Where trans.Code_ITK = itk.Code_itk _
                               And trans.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                               And trans.Code_region_user = Declarations.CODE_REGION_BASE
                               Select trans)

                db.TransitionITK.DeleteOnSubmit(transASuppr)
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the weaning comments of the plan, using the same filter as the other child
    ''' deletions.
    ''' </summary>
    Shared Sub SupprimerCommentaireSevrageITK(itk As ITK)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            For Each comSevrageASuppr In (From quant In db.CommentaireSevrageITK
                           Where quant.Code_ITK = itk.Code_itk _
                           And quant.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                           And quant.Code_region_user = Declarations.CODE_REGION_BASE
                           Select quant)

                db.CommentaireSevrageITK.DeleteOnSubmit(comSevrageASuppr)
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

#End Region

#Region "Ajout/modification"

    ''' <summary>
    ''' Each inner list is one block. Block n gets No_bloc n and the step code codes(n-1). For
    ''' example, three lists with the second empty give rows with No_bloc 1 and 3 and steps codes(0)
    ''' and codes(2). codes is read only for non-empty blocks, but it must have an entry at each
    ''' such position.
    ''' </summary>
    Public Sub AjouterProduitsEoliaParametrage(ByVal listeEolia As List(Of List(Of ProduitEolia)), ByVal codes As List(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' noBloc goes up after every inner list, empty ones included, so block numbers follow list
        ' positions.
        Dim noBloc As Integer = 1
        Try
            For Each liste As List(Of ProduitEolia) In listeEolia
                For Each eo As ProduitEolia In liste
                    ' Only the product code is stored; the ProduitX association is left empty.
                    Dim eoITK As New ProduitEoliaITK With {.Code_ITK = ITKEnCours.Code_itk, .Code_user = Declarations.CODE_TECHNICIEN_BASE, _
                                                           .Code_region_user = Declarations.CODE_REGION_BASE, _
                                                           .Code_produit_eolia = eo.Code_produit_eolia, _
                                                           .Code_etape_itk = codes(noBloc - 1), _
                                                           .No_bloc = noBloc,
                                                           .ProduitX = Nothing,
                                                           .Statut = Declarations.StatutEnregistrement.ATransferer}
                    db.ProduitEoliaITK.InsertOnSubmit(eoITK)

                Next
                noBloc += 1
            Next

            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Same block and step numbering as AjouterProduitsEoliaParametrage, but it also copies period,
    ''' quantity and comment from the given rows. The rows themselves are not reused; new ones are
    ''' keyed to the current plan.
    ''' </summary>
    Public Sub AjouterProduitsEoliaResultats(ByVal listeEolia As List(Of List(Of ProduitEoliaITK)), ByVal codes As List(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim noBloc As Integer = 1

        Try
            For Each liste As List(Of ProduitEoliaITK) In listeEolia
                For Each eo As ProduitEoliaITK In liste
                    Dim eoITK As New ProduitEoliaITK With {.Code_ITK = ITKEnCours.Code_itk, .Code_user = Declarations.CODE_TECHNICIEN_BASE, _
                                                           .Code_region_user = Declarations.CODE_REGION_BASE, _
                                                           .No_bloc = noBloc, _
                                                           .Code_produit_eolia = eo.Code_produit_eolia, _
                                                           .Code_etape_itk = codes(noBloc - 1),
                                                           .ProduitX = (From source1 In db.ProduitEolia Where source1.Code_produit_eolia = eo.Code_produit_eolia).SingleOrDefault, _
                                                           .Periode = eo.Periode, _
                                                           .Quantite = eo.Quantite, _
                                                           .Commentaire = eo.Commentaire,
                                                           .Statut = Declarations.StatutEnregistrement.ATransferer}
                    db.ProduitEoliaITK.InsertOnSubmit(eoITK)

                Next
                noBloc += 1
            Next

            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' True as soon as the current plan has at least one quantity cell, or else at least one
    ''' comment. Quantities are checked first, so the comment count runs only when there are none.
    ''' An error yields False.
    ''' </summary>
    Public Function EstResultatsSauvegardes() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim nb As Integer

            nb = (From listeQte In db.QuantiteProduitITK
                  Where listeQte.Code_itk = ITKEnCours.Code_itk And listeQte.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                            And listeQte.Code_region_user = Declarations.CODE_REGION_BASE).Count

            If nb > 0 Then Return True


            nb = (From listeQte In db.CommentaireITK
                  Where listeQte.Code_ITK = ITKEnCours.Code_itk And listeQte.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                            And listeQte.Code_region_user = Declarations.CODE_REGION_BASE).Count

            If nb > 0 Then Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' i numbers the rations and goes up for every entry, Nothing included, so No_ration follows
    ''' list position. For example, [A, Nothing, C] with i = 1 stores A as ration 1 and C as ration
    ''' 3. Because i is passed by value, the caller's variable is unchanged.
    ''' </summary>
    Public Sub AjouterCalculITK(ByVal listeCalculs As List(Of Calcul), Optional i As Integer = 1)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            For Each cal As Calcul In listeCalculs

                If Not IsNothing(cal) Then

                    Dim calITK As New CalculITK With {.Code_ITK = ITKEnCours.Code_itk, .Code_user = Declarations.CODE_TECHNICIEN_BASE, _
                                                       .Code_region_user = Declarations.CODE_REGION_BASE, .Code_calcul = cal.Code_calcul}

                    calITK.Code_user = CODE_TECHNICIEN_BASE
                    calITK.Code_region_user = CODE_REGION_BASE
                    calITK.No_ration = i
                    calITK.Statut = Declarations.StatutEnregistrement.ATransferer

                    db.CalculITK.InsertOnSubmit(calITK)
                End If

                i = i + 1
            Next

            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Stores one row per non-empty cell of the table. No_ordre is the row's position in
    ''' listeQuantites (from 1), No_colonne is the cell's column, and noTableau and codeEtape are
    ''' the same for every cell. ChargeTableaux reads these rows back with the same keys.
    ''' </summary>
    Public Sub AjouterQuantiteProduitsITK(listeQuantites As List(Of TableauRation), noTableau As Integer, codeEtape As Integer, qteColonnes As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim noBloc As Integer = 1

            If Not IsNothing(listeQuantites) Then
                If listeQuantites.Count > 0 Then
                    For Each qte As TableauRation In listeQuantites
                        Dim listeTempQuantites As List(Of Single?) = New List(Of Single?)

                        'Recupere les quantites de 1 a 7, seulement si c'est dans le tableau
                        For i As Integer = 1 To qteColonnes
                            Select Case i
                                Case 1
                                    listeTempQuantites.Add(qte.Quantite1)
                                Case 2
                                    listeTempQuantites.Add(qte.Quantite2)
                                Case 3
                                    listeTempQuantites.Add(qte.Quantite3)
                                Case 4
                                    listeTempQuantites.Add(qte.Quantite4)
                                Case 5
                                    listeTempQuantites.Add(qte.Quantite5)
                                Case 6
                                    listeTempQuantites.Add(qte.Quantite6)
                                Case 7
                                    listeTempQuantites.Add(qte.Quantite7)
                            End Select

                        Next

                        ' A Nothing cell writes no row but still moves noColonne on, so each
                        ' stored cell keeps its real column. For example, row 2 with quantities
                        ' (5, Nothing, 3) and qteColonnes = 3 stores (ordre 2, colonne 1, 5) and
                        ' (ordre 2, colonne 3, 3).
                        Dim noColonne As Integer = 1
                        For Each q As Single? In listeTempQuantites

                            If Not IsNothing(q) Then

                                Dim qteITK As New QuantiteProduitITK With {.Code_itk = ITKEnCours.Code_itk, .Code_produit = qte.Code_produit,
                                        .Code_user = Declarations.CODE_TECHNICIEN_BASE,
                                        .Code_region_user = Declarations.CODE_REGION_BASE, .No_tableau = noTableau, .Code_etape_itk = codeEtape,
                                        .No_colonne = noColonne, .No_ordre = noBloc}
                                If Not IsNothing(q) Then qteITK.Valeur = Single.Parse(q)
                                qteITK.Statut = Declarations.StatutEnregistrement.ATransferer
                                db.QuantiteProduitITK.InsertOnSubmit(qteITK)

                            End If
                            noColonne += 1
                        Next
                        noBloc += 1
                    Next
                End If
            End If

            ' This runs even when listeQuantites is Nothing or empty, so other pending changes on
            ' db are submitted here too.
            db.SubmitChanges()
            ' Collects each product code of the table once, to stamp those products as used just
            ' now.
            Dim listeCodesProduits As New List(Of Integer)
            If Not IsNothing(listeCodesProduits) Then
                If Not IsNothing(listeQuantites) Then
                    For Each qte As TableauRation In listeQuantites
                        If Not listeCodesProduits.Contains(qte.Code_produit) Then listeCodesProduits.Add(qte.Code_produit)
                    Next
                End If
            End If

            ' A separate Try, so a failure while stamping the products discards only pending
            ' changes and does not undo the quantities already submitted above.
            Try
                GestionApplication.EcritLog("Date derniere utilisation")
                For Each eo As Produit In (From source In db.Produit
                                         Where listeCodesProduits.Contains(source.Code_produit) And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                    And source.Code_region_user = Declarations.CODE_REGION_BASE
                                         Select source).ToList
                    eo.Date_derniere_utilisation = Date.Now

                Next

                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionBase.DiscardInsertsAndDeletes()
                GestionBase.DiscardUpdates()
            End Try

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Each transition is copied into a new object and moved onto the current plan's code, leaving
    ''' the given objects as they were. The inserts are queued outside the Try, so an error while
    ''' copying or queuing reaches the caller instead of being logged.
    ''' </summary>
    Public Sub AjouterTransitionITK(listeTransitionITK As List(Of TransitionITK))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For Each transOld As TransitionITK In listeTransitionITK
            Dim transNew As New TransitionITK
            transNew.CopyFrom(transOld)
            transNew.Code_ITK = ITKEnCours.Code_itk
            transNew.Statut = Declarations.StatutEnregistrement.ATransferer
            db.TransitionITK.InsertOnSubmit(transNew)

        Next
        Try
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

#End Region

#Region "Fonctions "

    ''' <summary>
    ''' A value stored for this calculation and criterion comes first. Only when there is none is
    ''' the production's reference list used, with level, race and phase (Nothing becomes phase 0).
    ''' The -1 arguments and the 0 are passed as they stand.
    ''' </summary>
    Public Shared Function RenvoieValeurCritere(codeNiveau As Integer, codeProduction As Integer, codeCritere As Integer, codeRace As Integer, codeCalcul As Integer, codePhase? As Integer) As Single
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Nullable, so that "no value stored" can be told apart from a stored 0 before the
        ' fallback is chosen.
        Dim valeurCritereCalcul? As Single = CalculCritereRepository.GetValeurCritere(codeCritere, codeCalcul, -1, -1)
        If IsNothing(codePhase) Then codePhase = 0

        If IsNothing(valeurCritereCalcul) Then
            Dim listeCriteresRef = CritereProductionReferenceRepository.ChargerListeCriteresReference(codeProduction)

            Dim valeurCritere As Single = GestionDonnees.RenvoieCritereProductionReference(listeCriteresRef, codeCritere, codeProduction, codeNiveau, codeRace, 0, codePhase.Value)

            Return valeurCritere
        Else
            Return valeurCritereCalcul
        End If
    End Function

    ''' <summary>
    ''' Same two-step lookup as RenvoieValeurCritere, for economic criteria and without a phase.
    ''' </summary>
    Public Shared Function RenvoieValeurCritereEconomique(ByVal codeNiveau As Integer, ByVal codeProduction As Integer, ByVal codeCritere As Integer, ByVal codeRace As Integer, codeCalcul As Integer) As Single
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim valeurCritereCalcul? As Single = CalculCritereEconomiqueRepository.GetValeurCritere(codeCritere, codeCalcul, -1, -1)

        If IsNothing(valeurCritereCalcul) Then
            Dim listeCriteresRef = CritereEconomiqueProductionReferenceRepository.ChargerListeCriteresReference(codeProduction)

            Dim valeurCritere As Single = GestionDonnees.RenvoieCritereEconomiqueReference(listeCriteresRef, codeCritere, codeProduction, codeNiveau, codeRace)

            Return valeurCritere
        Else
            Return valeurCritereCalcul
        End If
    End Function

#End Region

    ''' <summary>
    ''' Reads back a table that AjouterQuantiteProduitsITK saved for the current plan: one line per
    ''' saved row (No_ordre), each cell in the Quantite of its column, up to colonnes columns.
    ''' </summary>
    Public Function ChargeTableaux(codeEtape As Integer, Optional noTableau As Integer = 1, Optional colonnes As Integer = 7) As List(Of TableauRation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Cells beyond colonnes are dropped in the query, so a table saved with 7 columns and
            ' read with colonnes = 3 comes back with only Quantite1 to Quantite3 filled.
            Dim cellules = (From qte In db.QuantiteProduitITK
                            Where qte.Code_itk = ITKEnCours.Code_itk AndAlso qte.Code_user = CODE_TECHNICIEN_BASE _
                                AndAlso qte.Code_region_user = CODE_REGION_BASE AndAlso qte.No_tableau = noTableau _
                                AndAlso qte.Code_etape_itk = codeEtape AndAlso qte.No_colonne <= colonnes
                            Select qte).ToList()
            Dim liste As New List(Of TableauRation)
            ' Rows come back in No_ordre order. Rows that had no filled cell were never saved, so
            ' the numbering can have gaps. For example, if ordres 1 and 3 were saved, the result
            ' has two lines with Ordre 1 and 3.
            For Each ligne In cellules.GroupBy(Function(qte) qte.No_ordre).OrderBy(Function(g) g.Key)
                ' All cells of a saved row share one product, so the first cell gives the product
                ' of the whole line.
                Dim codeProduit As Integer = ligne.First.Code_produit
                Dim tableau As New TableauRation With {.Code_produit = codeProduit, .Ordre = ligne.Key,
                    .Produit = (From prod In db.Produit Where prod.Code_produit = codeProduit AndAlso prod.Code_user = CODE_TECHNICIEN_BASE _
                                    AndAlso prod.Code_region_user = CODE_REGION_BASE Select prod).FirstOrDefault}
                For Each cellule In ligne
                    Select Case cellule.No_colonne
                        Case 1 : tableau.Quantite1 = cellule.Valeur
                        Case 2 : tableau.Quantite2 = cellule.Valeur
                        Case 3 : tableau.Quantite3 = cellule.Valeur
                        Case 4 : tableau.Quantite4 = cellule.Valeur
                        Case 5 : tableau.Quantite5 = cellule.Valeur
                        Case 6 : tableau.Quantite6 = cellule.Valeur
                        Case 7 : tableau.Quantite7 = cellule.Valeur
                    End Select
                Next
                liste.Add(tableau)
            Next
            Return liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' On error this returns an empty list, not Nothing as RemplirTableau does, so callers
            ' can loop over the result without testing it.
            Return New List(Of TableauRation)
        End Try
    End Function

    ''' <summary>
    ''' One line per product of the given rations, with its quantity (Quantite_MB) in each ration
    ''' in Quantite1, Quantite2 and Quantite3, in the order of the rations. A missing ration leaves
    ''' its column empty.
    ''' </summary>
    Public Function RemplirTableau(ParamArray rations() As Calcul) As List(Of TableauRation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim liste As New List(Of TableauRation)
            ' Column n comes from rations(n-1). A Nothing entry is skipped but still takes up its
            ' column, so later rations keep their positions.
            For colonne = 1 To rations.Length
                If IsNothing(rations(colonne - 1)) Then Continue For
                Dim codeCalcul As Integer = rations(colonne - 1).Code_calcul
                For Each quantite In (From calProd In db.QuantiteCalcul Where calProd.Code_calcul = codeCalcul AndAlso calProd.Code_user = CODE_TECHNICIEN_BASE _
                                          AndAlso calProd.Code_region_user = CODE_REGION_BASE Select calProd).ToList()
                    Dim codeProduit As Integer = quantite.Code_produit
                    ' Lines are merged by product code. The first ration that lists a product
                    ' fixes where that line appears in the result.
                    Dim ligne = liste.FirstOrDefault(Function(l) l.Code_produit = codeProduit)
                    If IsNothing(ligne) Then
                        ligne = New TableauRation With {.Code_produit = codeProduit,
                            .Produit = (From prod In db.Produit Where prod.Code_produit = codeProduit AndAlso prod.Code_user = CODE_TECHNICIEN_BASE _
                                            AndAlso prod.Code_region_user = CODE_REGION_BASE Select prod).FirstOrDefault}
                        liste.Add(ligne)
                    End If
                    ' Only the first three rations fill a quantity. A fourth ration can still add
                    ' lines for its products, but those lines keep every quantity empty. If a
                    ' ration lists the same product twice, the later value overwrites the earlier
                    ' one.
                    Select Case colonne
                        Case 1 : ligne.Quantite1 = quantite.Quantite_MB
                        Case 2 : ligne.Quantite2 = quantite.Quantite_MB
                        Case 3 : ligne.Quantite3 = quantite.Quantite_MB
                    End Select
                Next
            Next
            Return liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Start, middle and end of lactation go to columns 1, 2 and 3, in that order.
    ''' </summary>
    Public Function RemplirTableauLactation(calDebut As Calcul, calMilieu As Calcul, calFin As Calcul) As List(Of TableauRation)
        Return RemplirTableau(calDebut, calMilieu, calFin)
    End Function

End Class
