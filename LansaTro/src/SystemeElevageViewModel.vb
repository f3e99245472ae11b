' Manages breeding systems for an editor screen: shared functions read SystemeElevage rows from
' db, and instance methods edit, save and delete one system together with its
' AtelierSystemeElevage link rows and its translation. Editing works on two objects:
' _systemeEnCours, the working copy, and _systemeSource, the object that gets persisted.
' CreateNewSystemeElevage or OpenSystemeElevage must run first, because ChargerListeAteliers,
' RafraichitListeAteliers, AjouterElement, ModifierElement and ModificationApportee all read both
' fields. Saving copies the edits onto the source, submits it, rewrites every link row from the
' working copy's workshop list, and then stores a translation for privileged users.
Imports System.Reflection

Public Class SystemeElevageViewModel
    Implements IViewModel

#Region "Variables de classe"

    ''' <summary>
    ''' Working copy that the screen edits. Its ListeAteliers is what SauvegarderAteliers writes,
    ''' and its code keys the link and translation rows.
    ''' </summary>
    Private _systemeEnCours As SystemeElevage
    ''' <summary>
    ''' Object that is inserted or updated. After OpenSystemeElevage it is the caller's own
    ''' instance, so CopyFrom in the save methods writes the edits onto that instance.
    ''' </summary>
    Private _systemeSource As SystemeElevage

#End Region

#Region "Fonctions génériques de récupération d'informations"

    ''' <summary>
    ''' Falls back to the unfiltered list when no workshop is available. Otherwise it keeps only
    ''' systems linked to at least one available workshop code, and returns Nothing on any error.
    ''' </summary>
    Public Shared Function GetListeElementsUtilise() As List(Of SystemeElevage)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim listeAteliersDispo = AtelierRepository.RenvoieListeAteliersDispo()
        If listeAteliersDispo.Count = 0 Then Return GetListeElements()
        Try
            ' A system linked to several available workshops comes out of the join once per link,
            ' so Distinct is needed to keep one entry. Sorting happens after ToList, so
            ' NomTraduction is evaluated in memory and not in SQL.
            Return (From source In db.SystemeElevage
                Join sourceAt In db.AtelierSystemeElevage
                    On source.Code_systeme_elevage Equals sourceAt.Code_systeme_elevage
                Where listeAteliersDispo.Contains(sourceAt.Code_atelier)
                Select source
                Distinct).ToList.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeElements() As List(Of SystemeElevage)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' Loads every system, then sorts by NomTraduction in memory. Returns Nothing on
            ' failure, which callers must handle.
            Return (From prod In db.SystemeElevage Select prod).ToList.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Private ReadOnly Property ListeElements As IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property

    Public Shared Function GetElementByCode(codeElement As Integer) As SystemeElevage
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' SingleOrDefault gives Nothing when no row has this code. If several rows match it
            ' throws, and the catch also turns that into Nothing.
            Return (From source In db.SystemeElevage
                Where source.Code_systeme_elevage = codeElement
                ).SingleOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function
#End Region


#Region "Fonction de création ou de modification"

    ''' <summary>
    ''' Valider(False) validates the system as a new element. On success the system gets its code
    ''' and status 1, is copied onto the source and is queued for insert.
    ''' </summary>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If _systemeEnCours.Valider(False) Then
            ' The code is assigned before CopyFrom, so the inserted row, the link rows and the
            ' translation key all share the same value.
            _systemeEnCours.SetCodeSystemeElevage()
            _systemeEnCours.Statut = 1
            _systemeSource.CopyFrom(_systemeEnCours)
            'on l'ajoute
            db.SystemeElevage.InsertOnSubmit(_systemeSource)
            Try
                db.SubmitChanges()
                ' Workshop links are written after the system row exists. A failure there
                ' returns False.
                If Not SauvegarderAteliers() Then Return False
                If (EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR) Then
                    ' The key is the system code as a string and the table name is
                    ' "SYSTEME_ELEVAGE", which matches the filter SupprimerTraduction uses.
                    TraductionRepository.EnregistreDonneeTraduite(CType(_systemeEnCours.Code_systeme_elevage, String), _
                        _systemeEnCours.Nom, "SYSTEME_ELEVAGE", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                ' Drops the pending insert so that a later SubmitChanges on the shared db does not
                ' send it again.
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' There is no InsertOnSubmit here. The update rests on _systemeSource being a persisted
    ''' object, so the values copied onto it are what SubmitChanges sends, with status 2.
    ''' </summary>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If _systemeEnCours.Valider(True) Then
            _systemeEnCours.Statut = 2
            _systemeSource.CopyFrom(_systemeEnCours)
            Try
                db.SubmitChanges()
                If Not SauvegarderAteliers() Then Return False
                If (EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR) Then
                    TraductionRepository.EnregistreDonneeTraduite(CType(_systemeEnCours.Code_systeme_elevage, String), _
                                    _systemeEnCours.Nom, "SYSTEME_ELEVAGE", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
                ' Drops the pending updates so that the failed values are not resent by a later
                ' submit.
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' A system is deleted only if it has no link rows and IsSEUtilise reports it unused. Blocked
    ''' names are collected into two messages. With test set, the first blocked system discards
    ''' pending deletes and returns False without showing a message.
    ''' </summary>
    Public Function SupprimerElement(listeSystemes As IList, Optional test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim nbrElts As Integer
        Dim messageErreur = ""
        Dim messageErreur2 = ""
        ' One transaction for the whole list: FinirTransaction rolls back whatever was not
        ' committed, so an early return or an error leaves every system and its links as they were.
        Dim connexionOuverteIci As Boolean = GestionBase.DebuterTransaction()
        Try
            ' Example with systems A (no links, unused), B (linked) and C (no links, used by a
            ' breeder). With test False, A is deleted, B goes to messageErreur2, C goes to
            ' messageErreur, and the result is True. With test True, the method stops at B and
            ' returns False.
            For Each sys As SystemeElevage In listeSystemes
                ' A fresh working copy is needed because SupprimerAteliers reads its code. This
                ' replaces any system that was being edited.
                _systemeEnCours = New SystemeElevage
                _systemeEnCours.CopyFrom(sys)

                nbrElts = (From listeAt In db.AtelierSystemeElevage
                    Where listeAt.Code_systeme_elevage = _systemeEnCours.Code_systeme_elevage).Count

                'cas ou le systeme existe toujours, pour pouvoir le supprimer, 
                'il faut vérifier que celui ci n'est associé à aucun atelier et à aucun eleveur
                If nbrElts = 0 Then
                    If (Not BaseRepository.SystemeElevageEleveurRepository.IsSEUtilise(_systemeEnCours.Code_systeme_elevage)) Then
                        'supprimer tous les ateliers utilisé pour le systeme
                        SupprimerAteliers()
                        'supprimer traduction
                        SupprimerTraduction(_systemeEnCours.Code_systeme_elevage)
                        'supprimer le systeme d'elevage
                        db.SystemeElevage.DeleteOnSubmit(sys)
                    Else
                        ' Names are joined with CRLF so that each blocked system appears on its
                        ' own line in the message box.
                        messageErreur &= sys.Nom & vbCrLf
                        If test Then GestionBase.DiscardInsertsAndDeletes() : Return False
                    End If
                Else
                    messageErreur2 &= sys.Nom & vbCrLf
                    If test Then GestionBase.DiscardInsertsAndDeletes() : Return False
                End If
            Next sys
            ' Sends every queued delete and commits in one step, so nothing from this call is
            ' committed before the loop finishes.
            db.SubmitChanges()
            db.Transaction.Commit()
            If Not test Then
                ' Message for "used by a breeder" comes first, then the message for "linked to a
                ' workshop". Each part lists its names between its two translated texts.
                If messageErreur <> "" Or messageErreur2 <> "" Then
                    Dim message = ""
                    If messageErreur <> "" Then message = Traduire("Impossible de supprimer systèmes d'élevage : ", False, False, "") _
                            & vbCrLf & messageErreur & vbCrLf & Traduire("un éleveur au moins en fait partie !", False, False, "") & vbCrLf
                    If messageErreur2 <> "" Then message = message & Traduire("Impossible de supprimer systèmes d'élevage : ", False, False, "") _
                            & vbCrLf & messageErreur2 & vbCrLf & Traduire("un atelier au moins en fait partie !", False, False, "")
                    MsgBox(message, MsgBoxStyle.OkOnly, Nothing)
                Else : MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
            ' Returns True even when some systems were skipped. False comes only from an exception
            ' or from a block in test mode.
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            'annule toutes les modifs
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            ' Passes back the flag from DebuterTransaction, so the end of the transaction matches
            ' how it was started.
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
        Return False
    End Function
#End Region


#Region "Methodes en rapport avec les ateliers"
    ''' <summary>
    ''' Both ListeAteliers receive the same selected Atelier objects. Right after loading,
    ''' ModificationApportee therefore compares equal lists.
    ''' </summary>
    Public Function ChargerListeAteliers() As List(Of Atelier)
        'cette methode est utilisé pour charger la liste à tous les ateliers en y précisant ceux qui sont déjà présent
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            'on commence par vider la liste en cours
            _systemeEnCours.ListeAteliers = New List(Of Atelier)
            _systemeEnCours.ListeAteliers = New List(Of Atelier)
            'on récupére la liste de tous les ateliers
            Dim listeAteliers = CType(AtelierViewModel.GetListeElements, List(Of Atelier))
            'puis on récupère ceux associé au systeme
            Dim listeAteliersSysteme = New List(Of Integer)()
            Dim requete = (From atel In db.AtelierSystemeElevage
                            Where atel.Code_systeme_elevage = _systemeSource.Code_systeme_elevage
                            Select atel.Code_atelier)
            If requete.Count > 0 Then listeAteliersSysteme = requete.ToList()

            'on charge ensuite la liste des ateliers liés au systeme
            'si l'atelier est un de ceux communs à tous système
            'sinon non

            'On initialise la liste des ateliers deja associés.
            _systemeSource.ListeAteliers = New List(Of Atelier)
            For Each element In listeAteliers
                ' Workshop code 0 is selected for every system. Example: links {3, 5} select
                ' workshops 0, 3 and 5 and clear all others.
                If listeAteliersSysteme.Contains(element.Code_atelier) Or element.Code_atelier = 0 Then
                    element.Etat.EstSelectionne = True
                    _systemeSource.ListeAteliers.Add(element)
                    _systemeEnCours.ListeAteliers.Add(element)
                Else
                    element.Etat.EstSelectionne = False
                End If
                ' Every element is marked active, which RafraichitListeAteliers checks before it
                ' adds or removes anything.
                element.Etat.EstActive = True
            Next
            ' Returns a new list that holds the same Atelier instances, so a toggle on screen
            ' changes the objects stored in both ListeAteliers.
            Return listeAteliers.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replace-all save: it deletes every link for the current code and submits, inserts one row
    ''' per listed workshop with Statut 1, submits again and commits. A failure discards the pending
    ''' inserts and deletes and returns False.
    ''' </summary>
    Public Function SauvegarderAteliers() As Boolean
        'cette fonction est appelé lorsque l'utilisateur Sauvegarde le systeme d'elevage
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim connexionOuverteIci As Boolean = GestionBase.DebuterTransaction()
        Try
            'en premier on supprime tout
            db.AtelierSystemeElevage.DeleteAllOnSubmit( _
                From crit In db.AtelierSystemeElevage
                Where crit.Code_systeme_elevage = _systemeEnCours.Code_systeme_elevage)
            db.SubmitChanges()
            ' Each entry in the working list becomes one row, including the code 0 workshop when
            ' ChargerListeAteliers selected it.
            For Each element In _systemeEnCours.ListeAteliers.Select(Function(element1) element1)
                db.AtelierSystemeElevage.InsertOnSubmit(New AtelierSystemeElevage With {
                     .Code_systeme_elevage = _systemeEnCours.Code_systeme_elevage,
                     .Code_atelier = element.Code_atelier,
                     .Statut = 1})
            Next
            db.SubmitChanges()
            db.Transaction.Commit()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Errors are logged and the pending deletes are discarded, but the caller is not told, because
    ''' this is a Sub.
    ''' </summary>
    Public Sub SupprimerAteliers()
        'cette fonction est appelé lorsque l'utilisateur supprime le systeme d'elevage
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            'en premier on supprime tout
            db.AtelierSystemeElevage.DeleteAllOnSubmit( _
                From ar In db.AtelierSystemeElevage
                Where ar.Code_systeme_elevage = _systemeEnCours.Code_systeme_elevage)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Delegates to EstEgal, so what counts as a change is decided by SystemeElevage.
        Return Not _systemeEnCours.EstEgal(_systemeSource)
    End Function

    Public Function CreateNewSystemeElevage() As SystemeElevage
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Both fields start as new, separate instances, so the later CopyFrom in AjouterElement
        ' fills the object that gets inserted.
        _systemeEnCours = New SystemeElevage
        _systemeSource = New SystemeElevage
        Return _systemeEnCours
    End Function

    Public Function OpenSystemeElevage(systemeElevageChoisi As SystemeElevage) As SystemeElevage
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        _systemeEnCours = New SystemeElevage
        _systemeSource = systemeElevageChoisi
        ' The working copy is separate from the source, so edits reach the source only when a save
        ' calls CopyFrom.
        _systemeEnCours.CopyFrom(_systemeSource)
        Return _systemeEnCours
    End Function

    ''' <summary>
    ''' Called after one workshop is toggled. Only active elements with this code count. A selected
    ''' element is added to the working list and a cleared one is removed. For example, selecting
    ''' code 5 adds that Atelier instance.
    ''' </summary>
    Public Function RafraichitListeAteliers(listeSource As List(Of Atelier), code As Integer) As List(Of Atelier)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        For Each element In listeSource
            If element.Code_atelier = code And element.Etat.EstActive Then
                If element.Etat.EstSelectionne Then
                    _systemeEnCours.ListeAteliers.Add(element)
                Else
                    ' Remove matches by object equality, so it relies on the same instances that
                    ' ChargerListeAteliers placed in the list.
                    _systemeEnCours.ListeAteliers.Remove(element)
                End If
            End If
        Next
        Return listeSource
    End Function

#End Region

#Region "Methode en rapport avec la traduction"
    ''' <summary>
    ''' SupprimerElement passes the system code here. The deletes are submitted at once, and on
    ''' failure the method discards pending changes and returns False.
    ''' </summary>
    Public Function SupprimerTraduction(codeProduction As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            db.Traduction.DeleteAllOnSubmit( _
                From ar In db.Traduction
                Where ar.Code = codeProduction And ar.Nom_table = "SYSTEME_ELEVAGE")
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            'annule toutes les modifs
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

#End Region

End Class
