''' <summary>
''' Lists, creates, edits and deletes Monnaie records through the shared db data context, and keeps
''' each currency's rows in Traduction in step. CreateNewMonnaie or OpenMonnaie must run before
''' editing: they set a working copy that the UI changes and a source object. AjouterElement and
''' ModifierElement copy the working copy into the source and then call SubmitChanges, and
''' ModificationApportee compares the two objects. AjouterEuro queues a fixed EURO currency, and
''' deletion removes a currency's translations before the currency row.
''' </summary>
Public Class MonnaieViewModel
    Implements IViewModel

    Private _monnaieEnCours As Monnaie
    Private _monnaieSource As Monnaie


    Public Shared Function GetListeElements() As List(Of Monnaie)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' Sorts by Nom in the database, then stably by NomTraduction in memory, so currencies
            ' with equal NomTraduction stay in Nom order. On any error the method returns Nothing,
            ' so callers must handle a null list.
            Return (From source In db.Monnaie Select source Order By source.Nom).ToList().OrderBy(Function(x) x.NomTraduction).ToList()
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

    Public Shared Function GetElementByCode(ByVal codeElement As Integer) As Monnaie
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' Gives Nothing when no currency has this code. SingleOrDefault throws when several
            ' do; that exception is caught and logged, and the method also returns Nothing.
            Return (From source In db.Monnaie Where source.Code_monnaie = codeElement).SingleOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Sub AjouterEuro()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try

            Dim monnaie As New Monnaie
            monnaie.Nom = "EURO"
            monnaie.Symbole = "€"
            monnaie.Code_ISO = "EUR"
            ' The code comes from SetCodeMonnaie, the same call AjouterElement uses for new
            ' currencies.
            monnaie.SetCodeMonnaie()

            ' The insert is only queued: the row is written by the next SubmitChanges on db.
            ' Errors are logged and not reported to the caller.
            db.Monnaie.InsertOnSubmit(monnaie)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try

    End Sub


    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' When validation fails, nothing is queued or written and the method returns False.
        If _monnaieEnCours.Valider(False) Then

            _monnaieEnCours.SetCodeMonnaie()
            _monnaieEnCours.Statut = 1

            ' The source object is inserted, not the working copy, so after a successful submit
            ' both hold equal values and ModificationApportee returns False.
            _monnaieSource.CopyFrom(_monnaieEnCours)
            db.Monnaie.InsertOnSubmit(_monnaieSource)

            Try
                db.SubmitChanges()

                ' The translation is saved only after the row exists in the database, and only
                ' when one of these three flags is set.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_monnaieEnCours.Code_monnaie, _monnaieEnCours.Nom, "MONNAIE")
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

        ' Statut becomes 2 for updates, against 1 on insert. Edits reach the database only through
        ' CopyFrom into _monnaieSource, the object passed to OpenMonnaie.
        If _monnaieEnCours.Valider(True) Then
            _monnaieEnCours.Statut = 2

            _monnaieSource.CopyFrom(_monnaieEnCours)

            Try
                db.SubmitChanges()

                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_monnaieEnCours.Code_monnaie, _monnaieEnCours.Nom, "MONNAIE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                DiscardUpdates()
            End Try

        End If

        Return False
    End Function

    Public Function SupprimerElement(ByVal listeMonnaie As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' SupprimerTraduction deletes and submits each currency's translations before its
            ' delete is queued. Since that call submits the same db, from the second item on it
            ' also writes currency deletions queued earlier. A failure there returns False at
            ' once. An empty list still submits, shows the message and returns True.
            For Each monnaie As Monnaie In listeMonnaie

                If Not SupprimerTraduction(monnaie.Code_monnaie) Then Return False

                db.Monnaie.DeleteOnSubmit(monnaie)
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
        Return Not _monnaieEnCours.EstEgal(_monnaieSource)
    End Function

    Public Function CreateNewMonnaie() As Monnaie
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        _monnaieEnCours = New Monnaie
        _monnaieSource = New Monnaie

        Return _monnaieEnCours
    End Function

    Public Function OpenMonnaie(ByVal monnaieChoisi As Monnaie) As Monnaie
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The chosen record becomes the source and is not edited directly; the fresh copy returned
        ' takes the UI's changes until ModifierElement copies them back.
        _monnaieEnCours = New Monnaie
        _monnaieSource = monnaieChoisi
        _monnaieEnCours.CopyFrom(_monnaieSource)

        Return _monnaieEnCours
    End Function

    Public Function SupprimerTraduction(ByVal codeMonnaie As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' Only rows tagged with the "MONNAIE" table name are removed, so rows with the same
            ' Code from other tables stay. The deletion is written immediately by SubmitChanges.
            db.Traduction.DeleteAllOnSubmit((From ar In db.Traduction Where ar.Code = codeMonnaie AndAlso ar.Nom_table = "MONNAIE"))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
End Class
