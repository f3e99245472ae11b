' Manages Niveau records through the shared data context db: it lists them, loads one for editing,
' saves it, deletes it, and keeps its links to productions in the NiveauProduction table. Editing
' works on two instances. _niveauEnCours is the working copy the user changes, and _niveauSource
' is the record that is saved. CreateNewNiveau or OpenNiveau must run first to set both, and
' ChargerListeProductions must run before RafraichitListeProductions or SauvegarderProductions,
' because those read ListeProductions. Failures are logged, pending changes are dropped through
' GestionBase, and the method returns Nothing or False.
Imports System.Data

Public Class NiveauViewModel
    Implements IViewModel

    ''' <summary>
    ''' Working copy that is validated and compared against the source. SupprimerElement also
    ''' replaces it with a copy of each niveau it deletes, because SupprimerProductions reads its
    ''' Code_niveau.
    ''' </summary>
    Private _niveauEnCours As Niveau
    ''' <summary>
    ''' Record that receives the edits through CopyFrom. After CreateNewNiveau it is a blank
    ''' instance, which AjouterElement inserts. After OpenNiveau it is the caller's own object, so
    ''' ModifierElement copies the edits onto it before SubmitChanges.
    ''' </summary>
    Private _niveauSource As Niveau

#Region "Methodes métier"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The query sorts by Nom in the database, then the list is sorted again in memory by
    ''' NomTraduction. OrderBy is stable, so niveaux with equal translations keep their Nom order.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Shared Function GetListeElements() As List(Of Niveau)
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            'liste des niveaux stockés dans la table niveau
            Dim liste = (From prod In db.Niveau Select prod Order By prod.Nom).ToList
            Return liste.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Explicit interface member that forwards to the shared function, so the interface sees the
    ''' same list.
    ''' </summary>
    Private ReadOnly Property IViewModel_GetListeElements As IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property

    ''' <summary>
    ''' Both branches return niveaux linked to codeProduction, ordered by Ordre_affichage. The cross
    ''' query in the second branch filters on equal codes, so it yields the same rows as a join.
    ''' With saufGenerique the niveau with code 0 is excluded. Returns Nothing on error.
    ''' </summary>
    Public Shared Function GetListeElementsByProduction(codeProduction As Integer, Optional ByVal saufGenerique As Boolean = False) As List(Of Niveau)
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            If saufGenerique = True Then
                Dim liste = (From niv In db.Niveau Join nivProd In db.NiveauProduction On niv.Code_niveau Equals nivProd.Code_niveau
                             Where nivProd.Code_production = codeProduction And niv.Code_niveau <> 0
                             Order By niv.Ordre_affichage Select niv).ToList
                Return liste
            Else
                Dim liste = (From np In db.NiveauProduction
                             From nv In db.Niveau
                             Where np.Code_production = codeProduction And nv.Code_niveau = np.Code_niveau
                             Select nv
                             Order By nv.Ordre_affichage).ToList
                Return liste
            End If
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function
    Public Shared Function GetElementByCode(codeElement As Integer) As Niveau
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' SingleOrDefault gives Nothing when no row matches. If more than one row matches it
            ' throws, and the Catch below also returns Nothing.
            Dim niveau = (From source In db.Niveau Where source.Code_niveau = codeElement Select source).SingleOrDefault
            Return niveau
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Order matters: validate, set the key, mark Statut 1, copy into the source, queue the insert,
    ''' submit, then rewrite the production links. SauvegarderProductions rethrows, so its failure
    ''' also ends in this Catch and the method returns False.
    ''' </summary>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If _niveauEnCours.Valider(False) Then          ' demander la modif ou ajout sur base 
            'verifier si la valeur de la cle primaire n'a pas changee                
            _niveauEnCours.SetCodeNiveau()
            'indiquer que l'element courant est nouveau
            _niveauEnCours.Statut = 1
            'placer les modifs dans l'enregistrement source
            _niveauSource.CopyFrom(_niveauEnCours)
            'sauver sur la base => ajouter une ligne a la table
            db.Niveau.InsertOnSubmit(_niveauSource)
            Try
                db.SubmitChanges()
                'enregistrer les productions
                SauvegarderProductions()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function


    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Valider(True) is the check for an existing record. Statut 2 marks the record as modified
        ' before the edits are copied onto the source instance.
        If _niveauEnCours.Valider(True) Then
            _niveauEnCours.Statut = 2
            _niveauSource.CopyFrom(_niveauEnCours)
            Try
                db.SubmitChanges()
                'enregistrer les productions
                SauvegarderProductions()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' With test True, the method only checks the niveaux. It returns False as soon as one is used
    ''' by a calcul, and it deletes nothing and shows no message. Otherwise every niveau without
    ''' calculs is deleted, and those with calculs are listed by Nom. Example: if A is free and B is
    ''' used, A is deleted, B is reported, and the result is still True.
    ''' </summary>
    Public Function SupprimerElement(listeNiveaux As IList, Optional test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            'verifier si aucun calcul ne travaille avec le Niveau ==> supprimer 
            Dim nb As Integer
            Dim message As String = ""
            If test Then
                For Each n As Niveau In listeNiveaux
                    ' This pre-check runs before any deletion, so a failed test leaves the
                    ' database untouched.
                    If CalculRepository.GetListeCalculsByNiveau(n.Code_niveau).Count > 0 Then Return False
                Next
            End If
            For Each n As Niveau In listeNiveaux
                ' The per-niveau helpers below read _niveauEnCours, so it must hold the niveau
                ' being deleted.
                _niveauEnCours = New Niveau()
                _niveauEnCours.CopyFrom(n)
                nb = (CalculRepository.GetListeCalculsByNiveau(_niveauEnCours.Code_niveau)).Count
                If nb = 0 Then
                    'supprimer les productions
                    SupprimerProductions()
                    ' supprimer traductions
                    SupprimerTraduction(_niveauEnCours.Code_niveau)
                    ' The original entity n is deleted, not the copy, because only n belongs to
                    ' the data context.
                    db.Niveau.DeleteOnSubmit(n)
                Else
                    message = message & n.Nom & vbCrLf
                    If test Then 'si on n' a pas besoin de savoir tous les niveaux qui travaillent avec des calculs en même temps, on arrete a la 1ere ligne trouvée
                        Return False
                    End If
                End If
            Next
            ' Commits the queued Niveau deletions. An exception here or above is caught, and the
            ' pending inserts and deletes are discarded.
            db.SubmitChanges()
            If Not test Then
                If message <> "" Then
                    Dim msg As String = ""
                    If message <> "" Then msg = TraitementChaines.Traduire("Impossible de supprimer Niveaux : ", False, False, "") & vbCrLf & message & vbCrLf & TraitementChaines.Traduire("un calcul au moins travaille avec ces Niveaux !", False, False, "") & vbCrLf

                    FunctionsApplication.MsgBox(msg, MsgBoxStyle.OkOnly, Nothing)
                Else
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function


    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' For a new niveau the source is blank, so any entered value counts as a modification.
        Return (Not _niveauEnCours.EstEgal(_niveauSource))
    End Function

    Public Function CreateNewNiveau() As Niveau
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        'creer une nouvelle instance
        _niveauEnCours = New Niveau
        'memoriser l'instance vierge;
        _niveauSource = New Niveau
        Return _niveauEnCours
    End Function
    ''' <summary>
    ''' The chosen record is kept as the source, and a fresh copy is handed out for editing, so
    ''' edits reach the source only when saved.
    ''' </summary>
    Public Function OpenNiveau(niveauChoisi As Niveau) As Niveau
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        'creer une nouvelle instance
        _niveauEnCours = New Niveau
        'memoriser l'instance source a modifier
        _niveauSource = niveauChoisi
        'copier les valeurs source dans l'instance dediee a la modif;
        _niveauEnCours.CopyFrom(_niveauSource)
        Return _niveauEnCours
    End Function


    Public Function SupprimerTraduction(codeNiveau As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            'enregistrer les modifications dans les traductions
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction Where ar.Code = codeNiveau And ar.Nom_table = "Niveau")
            'valider les modifications
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds both instances' ListeProductions from all productions and marks which ones are
    ''' checked. Example: if the niveau is linked to 3 and 5 and the productions are 0, 3, 5 and 7,
    ''' then 0, 3 and 5 are selected and added to both lists, and 7 is unselected. With ajout True
    ''' the existing links are ignored, so only production 0 is selected. Returns Nothing on error.
    ''' </summary>
    Public Function ChargerListeProductions(Optional ajout As Boolean = False) As List(Of Production)
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            'declarer que la liste des productions est vide
            _niveauSource.ListeProductions = New List(Of Production)
            _niveauEnCours.ListeProductions = New List(Of Production)
            'recuperer la liste de toutes les productions existantes
            Dim listeAllProd = ProductionViewModel.GetListeElements

            'recuperer la liste des productions du niveau en cours
            Dim listeProdDuCriteria As New List(Of Integer)
            Dim avecNv = From atel In db.NiveauProduction Where atel.Code_niveau = _niveauSource.Code_niveau Select atel.Code_production
            ' And does not short-circuit, so the count query always runs. ToList then queries the
            ' links a second time.
            If avecNv.Count > 0 And ajout = False Then listeProdDuCriteria = avecNv.ToList
            'remplit la propriete ListeProductions du niveau 
            For Each production In listeAllProd
                'ajout de la production pour cocher ses Productions
                If (listeProdDuCriteria.Contains(production.Code_production)) Or production.Code_production = 0 Then
                    production.Etat.EstSelectionne = True
                    _niveauSource.ListeProductions.Add(production)
                    _niveauEnCours.ListeProductions.Add(production)

                Else
                    production.Etat.EstSelectionne = False
                End If
                ' Production 0 is always selected and inactive, so RafraichitListeProductions can
                ' never uncheck it.
                If production.Code_production = 0 Then
                    production.Etat.EstActive = False
                Else
                    production.Etat.EstActive = True
                End If
            Next
            Return listeAllProd.ToList
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Sub SauvegarderProductions()
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim connexionOuverteIci As Boolean = False
        Try
            ' DebuterTransaction reports whether it opened the connection. That flag is passed to
            ' FinirTransaction in Finally, so the connection is closed only by the code that
            ' opened it.
            connexionOuverteIci = GestionBase.DebuterTransaction()
            ' Replaces the links wholesale. All existing rows for the niveau are deleted and
            ' submitted first, so the same pairs can be inserted again. Then one row with Statut 1
            ' is inserted for each entry in the working list.
            db.NiveauProduction.DeleteAllOnSubmit(From crit In db.NiveauProduction Where crit.Code_niveau = _niveauEnCours.Code_niveau)
            db.SubmitChanges()
            'enregistrer les productions du niveau
            For Each atel In _niveauEnCours.ListeProductions.Select(Function(element1) element1)
                db.NiveauProduction.InsertOnSubmit(New NiveauProduction() With {.Code_niveau = _niveauEnCours.Code_niveau, .Code_production = atel.Code_production, .Statut = 1})
            Next

            db.SubmitChanges()
            db.Transaction.Commit()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' Rolls back both submits. After the local changes are discarded, the exception is
            ' rethrown so AjouterElement or ModifierElement return False.
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the code of _niveauEnCours. Errors are logged and swallowed, so SupprimerElement
    ''' continues with the translation and niveau deletion.
    ''' </summary>
    Public Sub SupprimerProductions()
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            db.NiveauProduction.DeleteAllOnSubmit(From ar In db.NiveauProduction Where ar.Code_niveau = _niveauEnCours.Code_niveau)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Applies a checkbox change for production code to the working list only. An active entry that
    ''' is selected is added, and an unselected one is removed. Inactive entries such as production
    ''' 0 are ignored, and listeSource is returned as it was passed in.
    ''' </summary>
    Public Function RafraichitListeProductions(listeSource As List(Of Production), code As Integer) As List(Of Production)
        Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        For Each production In listeSource
            If production.Code_production = code And production.Etat.EstActive Then
                If production.Etat.EstSelectionne Then
                    _niveauEnCours.ListeProductions.Add(production)
                Else

                    _niveauEnCours.ListeProductions.Remove(production)
                End If

            End If
        Next
        Return listeSource
    End Function
#End Region
End Class
