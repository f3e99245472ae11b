''' <summary>
''' Edits, creates and deletes species records through the shared db context. It keeps two Espece
''' objects: a working copy that the caller edits, and a source object that db inserts or tracks.
''' CreateNewEspece or OpenEspece must run before AjouterElement, ModifierElement or
''' ModificationApportee, because there is no constructor and both fields start as Nothing. A save
''' validates the working copy and copies it onto the source, then submits; an authorised user also
''' gets a translation row. A species is deleted only when no Atelier row still refers to its code.
''' </summary>
Public Class EspeceViewModel
    Implements IViewModel

    ''' <summary>
    ''' Working copy handed to the caller for editing, and compared with the source by
    ''' ModificationApportee.
    ''' </summary>
    Private _especeEnCours As Espece
    ''' <summary>
    ''' Object that db inserts or updates; it gets the working copy's values only after validation
    ''' passes.
    ''' </summary>
    Private _especeSource As Espece

    Public Shared Function GetListeElements() As List(Of Espece)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The final order is by NomTraduction. Enumerable.OrderBy is stable, so the SQL order
            ' by Nom breaks ties: two species with the same NomTraduction and Nom "B" and "A" come
            ' out as A, then B.
            Return (From el In db.Espece
                    Order By el.Nom
                    Select el).ToList().OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Returns Nothing rather than an empty list, so every caller, including the interface
            ' property below, must allow for Nothing.
            Return Nothing
        End Try
    End Function
    Private ReadOnly Property IViewModel_GetListeElements() As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return EspeceViewModel.GetListeElements
        End Get
    End Property

    ''' <summary>
    ''' AjouterElement
    ''' </summary>
    ''' <returns>Renvoie false en cas d'erreur</returns>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _especeEnCours.Valider() Then
            ' The code is set before the copy, so the inserted source carries it, and it also keys
            ' the translation row written after the submit.
            _especeEnCours.SetCodeEspece()
            ' Statut 1 marks a creation; ModifierElement sets 2.
            _especeEnCours.Statut = 1
            _especeSource.CopyFrom(_especeEnCours)
            ' The source is queued, not the working copy, so the caller's object stays separate
            ' from the entity db tracks.
            db.Espece.InsertOnSubmit(_especeSource)
            Try
                db.SubmitChanges()
                'Ajout des valeurs par defaut a la table Traduction
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    ' The row is keyed by the code, Nom and "ESPECE", the same key that
                    ' SupprimerTraduction deletes by; other users get no default row.
                    TraductionRepository.EnregistreDonneeTraduite(_especeEnCours.Code_espece, _especeEnCours.Nom, "ESPECE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' ModifierElement
    ''' </summary>
    ''' <returns>Renvoie false en cas d'erreur</returns>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _especeEnCours.Valider(True) Then
            _especeEnCours.Statut = 2
            ' A source that came from a db query is already tracked, so copying into it is enough
            ' for SubmitChanges to send an update.
            _especeSource.CopyFrom(_especeEnCours)
            Try
                db.SubmitChanges()
                'Ajout des valeurs par defaut a la table Traduction
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_especeEnCours.Code_espece, _especeEnCours.Nom, "ESPECE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' SupprimerElement
    ''' </summary>
    ''' <returns>Renvoie false en cas d'erreur</returns>
    Public Function SupprimerElement(ByVal listeEspeces As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim nbAtelier As Integer
        Dim listeAnomalies As String = ""
        Try
            ' Items are cast to Espece; any other type throws, which ends in the Catch and returns
            ' False.
            For Each esp As Espece In listeEspeces
                Dim code_espece = esp.Code_espece

                ' Any Atelier row with this code blocks the deletion of this species.
                nbAtelier = (From listeAt In db.Atelier
                             Where listeAt.Code_espece = code_espece
                             Select listeAt).Count

                If nbAtelier = 0 Then
                    ' SupprimerTraduction calls SubmitChanges itself, which also sends every
                    ' species delete queued in earlier passes of the loop.
                    SupprimerTraduction(esp.Code_espece)
                    db.Espece.DeleteOnSubmit(esp)
                Else
                    listeAnomalies = listeAnomalies & esp.Nom & vbCrLf
                End If

            Next

            ' Blocked species were never queued, so they stay in the table.
            db.SubmitChanges()

            ' With test True no message is shown and the result is True even if some species were
            ' blocked. Example: three species, one used by an Atelier, means two are deleted; the
            ' call returns False after the message, or True in test mode.
            If Not test Then
                If listeAnomalies <> "" Then
                    MsgBox(Traduire("Impossible de supprimer espèces : ") & vbCrLf & listeAnomalies & vbCrLf & Traduire("un atelier au moins en fait partie !"), MsgBoxStyle.OkOnly)
                    Return False
                Else
                    MsgBox(Traduire("Suppression effectuée !"), MsgBoxStyle.OkOnly)
                End If
            End If

            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Function SupprimerTraduction(ByVal codeEspece As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction Where ar.Code = codeEspece And ar.Nom_table = "ESPECE")
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ModificationApportee
    ''' </summary>
    ''' <returns>Renvoie true si l'élément en cours diffère de la source</returns>
    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Right after CreateNewEspece both objects are blank, so this is False until the caller
        ' edits something.
        Return Not _especeEnCours.EstEgal(_especeSource)
    End Function

    Public Function CreateNewEspece() As Espece
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _especeEnCours = New Espece
        _especeSource = New Espece
        Return _especeEnCours
    End Function


    Public Function OpenEspece(especeChoisi As Espece) As Espece
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Edits go to a new copy, so the source stays unchanged until ModifierElement copies them
        ' back.
        _especeEnCours = New Espece
        _especeSource = especeChoisi
        _especeEnCours.CopyFrom(_especeSource)
        Return _especeEnCours
    End Function

End Class
