' Handles the add, edit and delete of production criteria (Critere) with a tracked source record
' and a separate in-progress copy. CreateNewCritere or OpenCritere prepares the pair before any
' edit. AjouterElement inserts the source and ModifierElement updates it, each after Valider
' succeeds on the copy. Translations are stored under the table name CRITERE. SupprimerElement
' refuses criteria that IsCritereUtilise reports as used by a production.
Imports System.Reflection
Imports LansaTro.CritereProductionRepository
Public Class CritereProductionViewModel
    Inherits CritereViewModel

    ''' <summary>
    ''' Record the data context inserts or updates; replaced by CreateNewCritere and OpenCritere.
    ''' </summary>
    Private _critereSource As Critere
    ''' <summary>
    ''' Copy the caller edits; SupprimerElement also overwrites it while looping.
    ''' </summary>
    Private _critereEnCours As Critere

    Public Property CritereSource As Critere
        Get
            Return _critereSource
        End Get
        Set(value As Critere)
            _critereSource = value
        End Set
    End Property

    Public Property CritereEnCours As Critere
        Get
            Return _critereEnCours
        End Get
        Set(value As Critere)
            _critereEnCours = value
        End Set
    End Property

    Public Overrides Function AjouterElement() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Adding passes False to Valider and sets Statut to Actif, while ModifierElement passes
        ' True and sets Inactif, both before the values are copied into the source.
        If _critereEnCours.Valider(False) Then
            _critereEnCours.SetCodeCritere()
            _critereEnCours.Statut = DatabaseEnum.EnumStatutReference.Actif
            _critereSource.CopyFrom(_critereEnCours)
            db.Critere.InsertOnSubmit(_critereSource)
            Try

                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    ' Stores the name as translated text keyed on the newly assigned Code_critere.
                    TraductionRepository.EnregistreDonneeTraduite(_critereEnCours.Code_critere, _critereEnCours.Nom, "CRITERE", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                ' Removes the failed insert from the context and falls through to return False.
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    Public Overrides Function ModifierElement() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If _critereEnCours.Valider(True) Then
            _critereEnCours.Statut = DatabaseEnum.EnumStatutReference.Inactif
            ' CopyFrom updates the tracked source in place, which is what SubmitChanges then sends
            ' as the update.
            _critereSource.CopyFrom(_critereEnCours)
            Try
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_critereEnCours.Code_critere, _critereEnCours.Nom, "CRITERE", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                ' Reverts pending updates on the shared context after the failed submit.
                DiscardUpdates()
            End Try
        End If

        Return False
    End Function

    Public Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Compares the edited copy with the source; False right after OpenCritere, because the
        ' copy was just taken from it.
        Return (Not _critereEnCours.EstEgal(_critereSource))
    End Function

    Public Overrides Function CreateNewCritere() As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        _critereEnCours = New Critere()
        _critereSource = New Critere()
        Return _critereEnCours
    End Function

    Public Overrides Function OpenCritere(critereChoisi As Object) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        _critereEnCours = New Critere()
        ' The chosen record stays the tracked source; only its copy is handed back for editing.
        _critereSource = critereChoisi
        _critereEnCours.CopyFrom(_critereSource)
        Return _critereEnCours
    End Function

    Public Overrides Function SupprimerElement(listeCriteres As System.Collections.IList, Optional test As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim listeMessageErreur As String = ""
        Try
            ' Unused criteria get their translations removed and their delete queued, and used
            ' ones only add their name to listeMessageErreur. In test mode, hitting a used
            ' criterion discards pending deletes and returns False at once.
            For Each critere As Critere In listeCriteres
                _critereEnCours = New Critere
                _critereEnCours.CopyFrom(critere)
                If Not IsCritereUtilise(_critereEnCours.Code_critere) Then
                    SupprimerTraduction(_critereEnCours.Code_critere)
                    db.Critere.DeleteOnSubmit(critere)
                Else
                    listeMessageErreur &= critere.Nom & vbNewLine
                    If test Then
                        DiscardInsertsAndDeletes()
                        Return False
                    End If
                End If
            Next

            db.SubmitChanges()

            ' On affiche le message seulement si ce n'est pas un test

            If Not test Then
                ' Outside test mode the user is told either which criteria were kept or that
                ' deletion succeeded; True is returned in both cases.
                If listeMessageErreur <> "" Then
                    Dim message As String = ""
                    If listeMessageErreur <> "" Then
                        message = Traduire("Impossible de supprimer critères : ", False, False, "") & vbNewLine & listeMessageErreur & vbNewLine & Traduire("une production au moins travaille avec ces critères !", False, False, "") & vbNewLine
                    End If
                    MsgBox(message, MsgBoxStyle.OkOnly, Nothing)
                Else
                    MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If


            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Overrides Function SupprimerTraduction(codeCritere As Integer) As Boolean

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Deletes only translations whose table name is CRITERE, so entries of other tables
            ' with the same code are kept.
            db.Traduction.DeleteAllOnSubmit(db.Traduction.Where(Function(ar) ar.Code = codeCritere And ar.Nom_table = "CRITERE"))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

End Class
