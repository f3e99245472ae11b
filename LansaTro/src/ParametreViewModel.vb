' Edits one Parametre at a time by keeping two objects: the current copy that the screen changes,
' and the source object it was opened from or created with. CreateNewParametre or OpenParametre
' must run first, because every other instance method reads these two fields. The Charger methods
' fill the value, workshop and epuisette-type lists from the database, and the Rafraichit methods
' keep the current lists in step with checkbox changes. AjouterElement or ModifierElement then
' validate the current object, copy it onto the source, persist it and save its linked lists.
' ModificationApportee compares the two objects to detect unsaved edits.
Imports System.Reflection
Imports LansaTro.BaseRepository

Public Class ParametreViewModel
    Implements IViewModel

    Dim _parametreEnCours As Parametre
    Dim _parametreSource As Parametre
    ''' <summary>
    ''' Only the catch of SauvegarderValeursParametre sets this to True, and SauvegarderListes
    ''' resets it at its start. After a save it therefore tells whether the value-list part failed.
    ''' </summary>
    Dim _erreurSauvegardeValeurs As Boolean
    Public ReadOnly Property ParametreEnCours() As Parametre
        Get
            Return _parametreEnCours
        End Get
    End Property

    Public Shared Function GetListeElements() As List(Of Parametre)
        'Permet d'obtenir une liste des élÌments
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return ParametreRepository.GetListeElements()
    End Function

    ''' <summary>
    ''' Exposes the shared list through the interface as a non-generic IList, calling the shared
    ''' function again on every read.
    ''' </summary>
    Private ReadOnly Property GetListeElementsViewModel() As IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property
    Public Shared Function GetElementByCode(codeElement As Integer) As Parametre
        'Permet d'obtenir un élément par son code
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return ParametreRepository.GetElementByCode(codeElement)
    End Function
    ''' <summary>
    ''' Reloads the current parameter's values, ordered by No_element. It rebuilds the source's list
    ''' from new ParametreListe objects filled by CopyFrom, so the two lists do not hold the same
    ''' instances. Returns Nothing if the query or the copying throws.
    ''' </summary>
    Public Function ChargerListeValeurs() As List(Of ParametreListe)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            _parametreSource.ListeValeurs = New List(Of ParametreListe)
            _parametreEnCours.ListeValeurs = (From lv In db.ParametreListe Where lv.Code_parametre = _parametreEnCours.Code_parametre Select lv Order By lv.No_element).ToList
            ' ToList on a query gives an empty list, not Nothing, when no row matches, so this
            ' branch is only a guard.
            If IsNothing(_parametreEnCours.ListeValeurs) Then
                _parametreEnCours.ListeValeurs = New List(Of ParametreListe)
            End If
            For Each oElement As ParametreListe In _parametreEnCours.ListeValeurs
                Dim oNewElement As New ParametreListe
                oNewElement.CopyFrom(oElement)
                _parametreSource.ListeValeurs.Add(oNewElement)
            Next
            ChargerListeValeurs = _parametreEnCours.ListeValeurs
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validation receives 0 and False here; ModifierElement passes the source's extraction order
    ''' and True instead. The code is assigned before the copy, so the source sent to the repository
    ''' carries it, and the linked lists are then saved under that same code. Returns True only when
    ''' validation, the repository insert and the value-list save all succeed. No status from the
    ''' workshop or epuisette-type saves is read.
    ''' </summary>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        'Permet de faire l'ajout d'un paramètre
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _parametreEnCours.Valider(0, False) Then
            _parametreEnCours.SetCodeParametre()
            _parametreEnCours.Statut = StatutEnregistrement.Ajoute
            _parametreSource.CopyFrom(_parametreEnCours)
            If ParametreRepository.AjouterElement(_parametreSource) Then
                SauvegarderListes()
                Return Not _erreurSauvegardeValeurs
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Ordre_extraction.Value throws when the source has no extraction order, so an opened
    ''' parameter must carry one. The repository call receives no object; the update relies on the
    ''' changes copied onto the source, which is the object passed to OpenParametre.
    ''' </summary>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        'Permet de faire la modification d'un paramètre
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _parametreEnCours.Valider(_parametreSource.Ordre_extraction.Value, True) Then
            _parametreEnCours.Statut = StatutEnregistrement.AModifier
            _parametreSource.CopyFrom(_parametreEnCours)
            If ParametreRepository.ModifierElement() Then
                SauvegarderListes()
                Return Not _erreurSauvegardeValeurs
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Workshop and epuisette-type links are saved for every parameter type, but values only for
    ''' Type_parametre "L". The flag is cleared first, so an earlier failure does not carry into
    ''' this save's result.
    ''' </summary>
    Private Sub SauvegarderListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _erreurSauvegardeValeurs = False
        ParametreAtelierRepository.SauvegarderAteliers(_parametreEnCours.Code_parametre, _parametreEnCours.ListeAteliers)
        ParametreTypeEpuisetteRepository.SauvegarderTypeEpuisettes(_parametreEnCours.Code_parametre, _parametreEnCours.ListeTypeEpuisettes)
        If _parametreEnCours.Type_parametre = "L" Then
            SauvegarderValeursParametre()
        End If
    End Sub

    ''' <summary>
    ''' A parameter is deleted only when neither the workshop-breeding check nor the epuisette-type
    ''' check reports it in use; otherwise its name is collected for the message. With test True,
    ''' the first parameter in use ends the call with False and no message box appears, although
    ''' parameters before it were already passed to the repository delete. Outside test mode the
    ''' result is True whenever no exception occurs, even when some names were refused.
    ''' </summary>
    Public Function SupprimerElement(listeParametres As IList, Optional test As Boolean = False) As Boolean _
        Implements IViewModel.SupprimerElement
        'Permet de faire une suppression de paramètres
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim msgErreurUtilisation As String = ""
            Dim msgErreurTypeEpuisette As String = ""
            For Each oElement As Parametre In listeParametres
                Dim oCodeParametre = oElement.Code_parametre
                'Mise ‡ jour de la liste des tables utilisant la table ‡ supprimer avant la suppression 
                If Not ParametreAtelierElevageRepository.IsParametreUtilise(oCodeParametre) Then
                    If Not ParametreTypeEpuisetteRepository.IsParametreUtilise(oCodeParametre) Then
                        ParametreRepository.SupprimerElement(oElement)
                    Else
                        msgErreurTypeEpuisette &= oElement.Nom & vbCrLf
                        If test Then Return False
                    End If
                Else
                    msgErreurUtilisation &= oElement.Nom & vbCrLf
                    If test Then Return False
                End If
            Next
            If Not test Then
                ' Example: deleting A, reported in use by the workshop-breeding check, and B,
                ' free, deletes B and shows one message that names A under the breeder text.
                If msgErreurUtilisation <> "" Or msgErreurTypeEpuisette <> "" Then
                    Dim strErreur As String = ""
                    'S'il y a encore des types d'epuisettes qui utilisent les parametres‡ supprimer
                    If msgErreurUtilisation <> "" Then
                        strErreur = Traduire("Impossible de supprimer Parametres : ", False, False, "") & vbCrLf & _
                        msgErreurUtilisation & vbCrLf & _
                        Traduire("un éleveur au moins en fait partie !", False, False, "") & vbCrLf
                    End If
                    If msgErreurTypeEpuisette <> "" Then
                        strErreur &= Traduire("Impossible de supprimer Parametres : ", False, False, "") & vbCrLf & _
                        msgErreurTypeEpuisette & vbCrLf & _
                        Traduire("un type de epuisette au moins en fait partie !", False, False, "")
                    End If
                    MsgBox(strErreur, MsgBoxStyle.OkOnly, Nothing)
                Else
                    MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
            SupprimerElement = True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' Any exception discards the pending inserts and deletes, so queued deletions of
            ' earlier parameters are not submitted later by accident.
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

#Region "Gestion des atelier"

    ''' <summary>
    ''' Returns the workshops from AtelierViewModel.GetListeElementsUtilise and marks as selected
    ''' those linked to the source's code. The same instances go into both the source and the
    ''' current lists. Every entry is marked active, which RafraichitListeAteliers requires before
    ''' it acts on an entry.
    ''' </summary>
    Public Function ChargerListeAteliers() As List(Of Atelier)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            _parametreSource.ListeAteliers = New List(Of Atelier)
            _parametreEnCours.ListeAteliers = New List(Of Atelier)
            Dim listeAteliers = AtelierViewModel.GetListeElementsUtilise()
            Dim listeAssocies As List(Of Integer) = New List(Of Integer)
            Dim listeAssocieInit = ParametreAtelierRepository.GetListeElementsByCodeParametre(_parametreSource.Code_parametre)
            If listeAssocieInit.Count > 0 Then
                listeAssocies = (From rs In listeAssocieInit Select rs.Code_atelier()).ToList
            End If
            For Each oElement In listeAteliers
                If listeAssocies.Contains(oElement.Code_atelier) Then
                    oElement.Etat.EstSelectionne = True
                    _parametreSource.ListeAteliers.Add(oElement)
                    _parametreEnCours.ListeAteliers.Add(oElement)
                Else
                    oElement.Etat.EstSelectionne = False
                End If
                oElement.Etat.EstActive = True
            Next
            ChargerListeAteliers = listeAteliers.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function



#End Region

#Region "Gestion des type epuisettes"

    ''' <summary>
    ''' Follows the same pattern as ChargerListeAteliers for epuisette types, but draws on every
    ''' type from TypeEpuisetteRepository rather than a used-only list.
    ''' </summary>
    Public Function ChargerListeTypeEpuisettes() As List(Of TypeEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            _parametreSource.ListeTypeEpuisettes = New List(Of TypeEpuisette)
            _parametreEnCours.ListeTypeEpuisettes = New List(Of TypeEpuisette)
            Dim listeTypeEpuisettes = TypeEpuisetteRepository.GetListeElements()
            Dim listeAssociesInit = ParametreTypeEpuisetteRepository.GetElementByCodeParametre(_parametreSource.Code_parametre)
            Dim listeAssocies As List(Of Integer) = New List(Of Integer)
            If listeAssociesInit.Count > 0 Then
                listeAssocies = (From rs In listeAssociesInit Select rs.Code_type_epuisette()).ToList
            End If
            For Each oElement In listeTypeEpuisettes
                If listeAssocies.Contains(oElement.Code_type_epuisette) Then
                    oElement.Etat.EstSelectionne = True
                    _parametreSource.ListeTypeEpuisettes.Add(oElement)
                    _parametreEnCours.ListeTypeEpuisettes.Add(oElement)
                Else
                    oElement.Etat.EstSelectionne = False
                End If
                oElement.Etat.EstActive = True
            Next
            ChargerListeTypeEpuisettes = listeTypeEpuisettes.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes the stored values that are missing from the new list, submits, then inserts the new
    ''' ones that are not stored, and submits again. Both submits run in one transaction, so a failed
    ''' insert pass also undoes the deletes.
    ''' </summary>
    Private Sub SauvegarderValeursParametre()
        'PermeT d'enregsitrer les valeurs du parametre
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Records what DebuterTransaction returned, so that the Finally block hands the same value
        ' to FinirTransaction on both the success path and the failure path.
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = GestionBase.DebuterTransaction()
            Dim listeValeursATraiter As New List(Of ParametreListe)
            Dim listeValeursATraiterEnCours As List(Of ParametreListe)
            Dim noElement As Integer = 1
            'Préparation de la nouvelle liste
            For Each oElement As ParametreListe In _parametreEnCours.ListeValeurs
                Dim oNewElement As New ParametreListe
                oElement.No_element = noElement
                oElement.Code_parametre = _parametreEnCours.Code_parametre
                oNewElement.CopyFrom(oElement)
                listeValeursATraiter.Add(oNewElement)
                noElement += 1
            Next
            'Créaetion de la liste des elements existant en BD
            listeValeursATraiterEnCours = (From atEl In db.ParametreListe Where atEl.Code_parametre = _parametreEnCours.Code_parametre Select atEl).ToList
            'Mise à jour des mets en suppression
            For Each oElementEnCours In listeValeursATraiterEnCours
                ' Contains uses ParametreListe equality, so which stored rows count as kept
                ' depends on how that type compares them with the new copies.
                If Not listeValeursATraiter.Contains(oElementEnCours) Then
                    db.ParametreListe.DeleteOnSubmit(oElementEnCours)
                End If
            Next
            db.SubmitChanges()
            'Mise à jour des mets en insertion
            For Each oElement In listeValeursATraiter
                If Not listeValeursATraiterEnCours.Contains(oElement) Then
                    ' Each copy not found among the stored rows is marked Ajoute and queued for
                    ' insertion; matching rows are left as stored.
                    oElement.Statut = StatutEnregistrement.Ajoute
                    db.ParametreListe.InsertOnSubmit(oElement)
                End If
            Next
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            _erreurSauvegardeValeurs = True
            ' Rolls back only when a transaction exists, then discards the pending changes. The
            ' flag makes AjouterElement or ModifierElement return False.
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' True when EstEgal reports that the current object differs from the source, meaning unsaved
    ''' edits exist.
    ''' </summary>
    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return Not _parametreEnCours.EstEgal(_parametreSource)
    End Function

    ''' <summary>
    ''' Both objects start new and separate, so the source gains values only when AjouterElement
    ''' copies the current object onto it.
    ''' </summary>
    Public Function CreateNewParametre() As Parametre
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _parametreEnCours = New Parametre
        _parametreSource = New Parametre
        Return _parametreEnCours
    End Function

    ''' <summary>
    ''' The source is the chosen object itself and the current one is a copy, so edits stay off the
    ''' chosen object until AjouterElement or ModifierElement copy them back.
    ''' </summary>
    Public Function OpenParametre(parametreChoisi As Parametre) As Parametre
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _parametreEnCours = New Parametre
        _parametreSource = parametreChoisi
        _parametreEnCours.CopyFrom(_parametreSource)
        Return _parametreEnCours
    End Function

    ''' <summary>
    ''' Applies one checkbox change. The active entry with the given code is added to the current
    ''' list when selected and removed when not; the source list is untouched. Add does not check
    ''' for an existing entry, so a selected entry passed twice is added twice. Example: checking
    ''' type 4 adds it, and unchecking it removes it.
    ''' </summary>
    Public Function RafraichitListeTypeEpuisettes(listeSource As List(Of TypeEpuisette), code As Integer) As _
        List(Of TypeEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For Each oElement In listeSource
            ' And evaluates both sides. When no entry matches the code, the list comes back
            ' unchanged.
            If oElement.Code_type_epuisette = code And oElement.Etat.EstActive Then
                If oElement.Etat.EstSelectionne Then
                    _parametreEnCours.ListeTypeEpuisettes.Add(oElement)
                Else
                    _parametreEnCours.ListeTypeEpuisettes.Remove(oElement)
                End If
            End If
        Next
        Return listeSource
    End Function

    ''' <summary>
    ''' Follows the same rule as RafraichitListeTypeEpuisettes, applied to workshops matched by
    ''' Code_atelier.
    ''' </summary>
    Public Function RafraichitListeAteliers(listeSource As List(Of Atelier), code As Integer) As List(Of Atelier)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For Each oElement In listeSource
            If oElement.Code_atelier = code And oElement.Etat.EstActive Then
                If oElement.Etat.EstSelectionne Then
                    _parametreEnCours.ListeAteliers.Add(oElement)
                Else
                    _parametreEnCours.ListeAteliers.Remove(oElement)
                End If
            End If
        Next
        Return listeSource
    End Function

    Public Function SupprimerTraduction(codeParametre As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return ParametreRepository.SupprimerTraduction(codeParametre)
    End Function
End Class
