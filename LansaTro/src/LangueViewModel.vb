''' <summary>
''' Lists, creates, edits and deletes Langue records through the shared db data context, and keeps
''' each language's rows in Traduction in step. CreateNewLangue or OpenLangue must be called before
''' editing, because they set the two fields: a working copy that the UI changes and a source
''' object. AjouterElement or ModifierElement copies the working copy into the source before calling
''' SubmitChanges. ModificationApportee compares the two objects to detect unsaved edits. Deletion
''' removes a language's translations before the language row itself.
''' </summary>
Public Class LangueViewModel
    Implements IViewModel

    Private _langueEnCours As Langue
    Private _langueSource As Langue

    Public Shared Function GetListeElements() As List(Of Langue)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' Sorts by Nom in the database, then sorts the materialized list again by
            ' NomTraduction in memory. OrderBy is stable, so languages with equal NomTraduction
            ' keep their Nom order; for example, Nom "B" then "A" with the same NomTraduction come
            ' out A, B. On any error the method returns Nothing, so callers must handle a null
            ' list.
            Return (From source In db.Langue Select source Order By source.Nom).ToList().OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Private ReadOnly Property IViewModel_GetListeElements() As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property

    Public Shared Function GetElementByCode(ByVal codeElement As Integer) As Langue
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Return LangueRepository.GetElementByCode(codeElement)
    End Function

    Public Shared Function GetElementByNom(ByVal nomElement As String) As Langue
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Return LangueRepository.GetElementByNom(nomElement)
    End Function

    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' When validation fails, nothing is queued or written and the method returns False.
        If _langueEnCours.Valider(False) Then

            _langueEnCours.SetCodeLangue()
            _langueEnCours.Statut = 1

            ' The source object is inserted, not the working copy, so after a successful submit
            ' both hold the same values and ModificationApportee reports no change.
            _langueSource.CopyFrom(_langueEnCours)
            db.Langue.InsertOnSubmit(_langueSource)

            Try
                db.SubmitChanges()


                ' The translation is recorded only after the row is saved, so the code from
                ' SetCodeLangue is already stored, and only when one of these three flags is set.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_langueEnCours.Code_langue, _langueEnCours.Nom, "LANGUE")
                End If

                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                DiscardInsertsAndDeletes()
            End Try

        End If

        Return False
    End Function

    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Edits reach the database only by copying them into _langueSource, the object passed to
        ' OpenLangue. Statut becomes 2 here, against 1 on insert.
        If _langueEnCours.Valider(True) Then
            _langueEnCours.Statut = 2
            _langueSource.CopyFrom(_langueEnCours)

            Try
                db.SubmitChanges()

                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_langueEnCours.Code_langue, _langueEnCours.Nom, "LANGUE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                DiscardUpdates()
            End Try

        End If

        Return False
    End Function

    Public Function SupprimerElement(ByVal listeLangue As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' SupprimerTraduction deletes and submits each language's translations before that
            ' language's own delete is queued. Because that call submits the same db, from the
            ' second item on it also writes the language deletions queued in earlier passes. If it
            ' fails, the method returns False at once. An empty list still submits, shows the
            ' message and returns True.
            For Each langue As Langue In listeLangue

                If Not SupprimerTraduction(langue.Code_langue) Then Return False

                db.Langue.DeleteOnSubmit(langue)
            Next

            db.SubmitChanges()
            ' The test flag only suppresses the confirmation box.
            If Not test Then FunctionsApplication.MsgBox(Traduire("Suppression effectuée !"))
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Returns True when the working copy differs from the source, meaning there are unsaved
        ' edits.
        Return Not _langueEnCours.EstEgal(_langueSource)
    End Function

    Public Function CreateNewLangue() As Langue
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        _langueEnCours = New Langue
        _langueSource = New Langue

        Return _langueEnCours
    End Function

    Public Function OpenLangue(ByVal langueChoisi As Langue) As Langue
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The chosen record becomes the source and is not edited directly; the fresh copy returned
        ' takes the UI's changes until ModifierElement copies them back.
        _langueEnCours = New Langue
        _langueSource = langueChoisi
        _langueEnCours.CopyFrom(_langueSource)

        Return _langueEnCours
    End Function

    Public Function SupprimerTraduction(ByVal codeLangue As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' The Nom_table filter leaves rows with the same Code but another table name
            ' untouched. The matching rows are written immediately by SubmitChanges.
            db.Traduction.DeleteAllOnSubmit((From ar In db.Traduction Where ar.Code = codeLangue AndAlso ar.Nom_table = "LANGUE"))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
End Class
