''' <summary>
''' Reads, adds, edits and deletes measurement units through the shared data context db, keeping a
''' working copy that the caller edits apart from the source entity that the context tracks or
''' inserts. CreateNewUniteMesure or OpenUniteMesure must run first to set both fields, because
''' AjouterElement, ModifierElement and ModificationApportee read them. Each save validates the
''' working copy, copies it into the source and then calls SubmitChanges. On failure it discards
''' pending changes through GestionBase. After a successful save, users holding one of three role
''' flags also record the name through TraductionRepository under "UNITE_MESURE".
''' </summary>
Public Class UniteMesureViewModel
    Implements IViewModel

    ''' <summary>
    ''' Working copy handed to the caller; replaced by each Create or Open call, and also reassigned
    ''' for each unit inside SupprimerElement.
    ''' </summary>
    Private _uniteEnCours As UniteMesure
    ''' <summary>
    ''' Entity the context tracks or will insert; it receives the working copy's values only when a
    ''' save passes validation.
    ''' </summary>
    Private _uniteSource As UniteMesure

    Public Shared Function GetListeElements() As List(Of UniteMesure)


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' All units are loaded into memory before sorting by NomTraduction, so the sort runs
            ' in .NET rather than in the query; on error the caller gets Nothing, not an empty
            ' list.
            Return (From um In db.UniteMesure Select um).ToList.OrderBy(Function(x) (x.NomTraduction)).ToList

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exposes the shared list through the interface as a non-generic IList.
    ''' </summary>
    Private ReadOnly Property IViewModel_GetListeElements As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property

    Public Shared Function GetElementByCode(codeElement As Integer) As UniteMesure
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' SingleOrDefault gives Nothing when no unit has this code and throws when several
            ' match, which the catch also turns into Nothing.
            Return (From source In db.UniteMesure Where source.Code_unite_mesure = codeElement Select source).SingleOrDefault

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Validation takes False here and True in ModifierElement.
        If Not _uniteEnCours.Valider(False) Then
            Return False
        End If
        ' The code is set before copying, so the inserted source entity carries it.
        _uniteEnCours.SetCodeUniteMesure()
        _uniteEnCours.Statut = StatutEnregistrement.Ajoute
        _uniteSource.CopyFrom(_uniteEnCours)
        ' The source, not the working copy, is inserted, so the source must be the fresh instance
        ' made by CreateNewUniteMesure.
        db.UniteMesure.InsertOnSubmit(_uniteSource)
        Try
            db.SubmitChanges()
            ' The translation is written only after the submit succeeds, keyed by the unit's code
            ' and name.
            If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then TraductionRepository.EnregistreDonneeTraduite(_uniteEnCours.Code_unite_mesure, _uniteEnCours.Nom, "UNITE_MESURE")
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Drops the pending insert so that a later SubmitChanges does not retry it.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function

    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not _uniteEnCours.Valider(True) Then
            Return False
        End If
        _uniteEnCours.Statut = StatutEnregistrement.AModifier
        ' No insert is queued: the source is already tracked, so copying into it is what
        ' SubmitChanges picks up.
        _uniteSource.CopyFrom(_uniteEnCours)
        Try
            db.SubmitChanges()
            If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then TraductionRepository.EnregistreDonneeTraduite(_uniteEnCours.Code_unite_mesure, _uniteEnCours.Nom, "UNITE_MESURE")
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Here pending updates are discarded, whereas AjouterElement discards inserts and
            ' deletes.
            GestionBase.DiscardUpdates()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' A unit is deleted only when no Nutriment, Critere or CritereEconomique row uses its code.
    ''' All queued deletes are submitted together, in test mode as well. Test mode stops at the
    ''' first blocked unit and shows no message.
    ''' </summary>
    Public Function SupprimerElement(listeUnites As IList, Optional test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim nbElementsLies As Integer
        Dim listeNoms As String = ""
        Dim listeNoms_critProd As String = ""
        Dim listeNoms_critEc As String = ""

        Try
            For Each uni As UniteMesure In listeUnites
                _uniteEnCours = New UniteMesure
                _uniteEnCours.CopyFrom(uni)

                'Vérifier pas de nutriment lié à cette unité de mesure 
                nbElementsLies = (From listeNut In db.Nutriment Where listeNut.Code_unite_mesure = _uniteEnCours.Code_unite_mesure).Count
                ' The checks run in this order, so each blocked unit is listed under one reason
                ' only. For example, a unit with 0 nutrients and 2 criteria goes into
                ' listeNoms_critProd.
                If nbElementsLies = 0 Then 'Pas de nutriment associé
                    nbElementsLies = (From critProd In db.Critere Where critProd.Code_unite_mesure = _uniteEnCours.Code_unite_mesure).Count
                    If nbElementsLies = 0 Then 'Pas de critère associé
                        nbElementsLies = (From critEc In db.CritereEconomique Where critEc.Code_unite_mesure = _uniteEnCours.Code_unite_mesure).Count
                        If nbElementsLies = 0 Then ' Pas de critère économique
                            db.UniteMesure.DeleteOnSubmit(uni)
                        Else
                            'Ajouter nom  dans liste_noms_critEc
                            listeNoms_critEc = listeNoms_critEc & uni.Nom & vbNewLine
                            ' In test mode the first blocked unit returns False, and the deletes
                            ' queued so far are discarded.
                            If test Then GestionBase.DiscardInsertsAndDeletes() : Return False
                        End If
                    Else
                        'Ajouter nom  dans liste_noms_critere
                        listeNoms_critProd = listeNoms_critProd & uni.Nom & vbNewLine
                        If test Then GestionBase.DiscardInsertsAndDeletes() : Return False
                    End If
                Else
                    ' Ajouter nom  dans liste_noms
                    listeNoms = listeNoms & uni.Nom & vbNewLine
                    If test Then GestionBase.DiscardInsertsAndDeletes() : Return False
                End If
            Next
            ' Deletes already queued are committed even when other units were blocked.
            db.SubmitChanges()

            If Not test Then
                ' Partial success is possible: with three units where one is used by a nutrient,
                ' two are deleted, the message names the third, and the result is False.
                If listeNoms <> "" Or listeNoms_critProd <> "" Or listeNoms_critEc <> "" Then
                    Dim chaine As String = ""
                    If listeNoms <> "" Then
                        chaine = Traduire("Impossible de supprimer unités : ") & vbNewLine & _
                    listeNoms & vbNewLine & _
                    Traduire("un nutriment au moins en fait partie !") & vbNewLine
                    End If

                    If listeNoms_critProd <> "" Then
                        chaine = chaine & Traduire("Impossible de supprimer unités : ") & vbNewLine & _
                listeNoms_critProd & vbNewLine & _
                Traduire("un critère de production au moins en fait partie !")
                    End If

                    If listeNoms_critEc <> "" Then
                        chaine = chaine & Traduire("Impossible de supprimer unités : ") & vbNewLine & _
                listeNoms_critEc & vbNewLine & _
                Traduire("un critère économique au moins en fait partie !")
                    End If

                    ' Sections appear in the order nutrient, production criterion, economic
                    ' criterion, each with its own list of names.
                    MsgBox(chaine)
                    Return False
                Else
                    MsgBox(Traduire("Suppression effectuée !"))
                    Return True
                End If

            End If
            ' Reached only in test mode, after every unit passed the checks and its delete was
            ' submitted.
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Discards the queued deletes so that they are not resubmitted later.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function

    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Requires a prior Create or Open call. Once a save has copied the working copy into the
        ' source, this is False until further edits are made.
        Return Not _uniteEnCours.EstEgal(_uniteSource)
    End Function

    Public Function CreateNewUniteMesure() As UniteMesure
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Two separate instances; only the source is inserted by AjouterElement.
        _uniteEnCours = New UniteMesure()
        _uniteSource = New UniteMesure()
        Return _uniteEnCours
    End Function


    Public Function OpenUniteMesure(uniteMesureChoisi As UniteMesure) As UniteMesure
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _uniteEnCours = New UniteMesure
        ' The chosen entity itself is kept, and the caller edits a copy, so it stays unchanged
        ' until ModifierElement copies back.
        _uniteSource = uniteMesureChoisi
        _uniteEnCours.CopyFrom(_uniteSource)
        Return _uniteEnCours
    End Function

    Public Function SupprimerTraduction(codeUniteMesure As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Deletes every translation row that has this code and the table name "UNITE_MESURE";
            ' the method returns True even when there are none.
            db.Traduction.DeleteAllOnSubmit((From ar In db.Traduction Where ar.Code = codeUniteMesure And ar.Nom_table = "UNITE_MESURE"))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function


End Class
