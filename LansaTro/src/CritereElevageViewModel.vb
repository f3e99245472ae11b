' Manages the add, edit and delete of CritereElevage records with a pair of objects. The source is
' the record the data context saves, and the in-progress copy is what the caller edits.
' CreateNewCritere or OpenCritere sets up the pair, and ModificationApportee compares the two.
' AjouterElement and ModifierElement validate the copy, move its values into the source with
' CopyFrom and submit through db. SupprimerElement deletes a list of criteria, skipping those
' IsCritereUtilise reports as in use.
Imports System.Reflection
Imports LansaTro.CritereElevageProductionRepository
Public Class CritereElevageViewModel
    Inherits CritereViewModel

    ''' <summary>
    ''' Record written to the database: a fresh instance after CreateNewCritere, or the chosen
    ''' record itself after OpenCritere.
    ''' </summary>
    Private _critereElevageSource As CritereElevage
    ''' <summary>
    ''' Working copy edited by the caller; its values reach the database only when copied into the
    ''' source.
    ''' </summary>
    Private _critereElevageEnCours As CritereElevage

    Public Property CritereElevageSource As CritereElevage
        Get
            Return _critereElevageSource
        End Get
        Set(value As CritereElevage)
            _critereElevageSource = value
        End Set
    End Property

    Public Property CritereElevageEnCours As CritereElevage
        Get
            Return _critereElevageEnCours
        End Get
        Set(value As CritereElevage)
            _critereElevageEnCours = value
        End Set
    End Property

    Public Overrides Function AjouterElement() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A failed validation returns False without touching the source or db. SetCodeCritere runs
        ' before the copy, so the inserted source and the translation below share the same code.
        If _critereElevageEnCours.Valider(False) Then
            _critereElevageEnCours.SetCodeCritere()
            _critereElevageEnCours.Statut = DatabaseEnum.EnumStatutReference.Actif
            _critereElevageSource.CopyFrom(_critereElevageEnCours)
            db.CritereElevage.InsertOnSubmit(_critereElevageSource)
            Try

                db.SubmitChanges()
                ' The translation is saved only for these roles and only after the insert has been
                ' submitted; an exception from it goes to the same handler.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_critereElevageEnCours.Code_critere_elevage, _critereElevageEnCours.Nom, "CRITERE_ELEVAGE", "")
                End If
                Return True

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                ' Drops the pending insert from the shared context, so a later SubmitChanges does
                ' not retry it.
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    Public Overrides Function ModifierElement() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Unlike AjouterElement, there is no InsertOnSubmit here: the source is the record
        ' OpenCritere received, so copying the edited values into it is what SubmitChanges writes.
        If _critereElevageEnCours.Valider(True) Then
            _critereElevageEnCours.Statut = DatabaseEnum.EnumStatutReference.Inactif
            _critereElevageSource.CopyFrom(_critereElevageEnCours)
            Try
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_critereElevageEnCours.Code_critere_elevage, _critereElevageEnCours.Nom, "CRITERE_ELEVAGE", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    Public Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' True as soon as EstEgal reports any difference, e.g. after the name is edited but not
        ' yet saved.
        Return (Not _critereElevageEnCours.EstEgal(_critereElevageSource))
    End Function

    Public Overrides Function CreateNewCritere() As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        _critereElevageEnCours = New CritereElevage()
        _critereElevageSource = New CritereElevage()
        Return _critereElevageEnCours
    End Function

    Public Overrides Function OpenCritere(critereElevageChoisi As Object) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        _critereElevageEnCours = New CritereElevage()
        ' The chosen object becomes the source itself while the caller edits a separate copy, so
        ' stored values stay intact until ModifierElement copies over them. An argument of another
        ' type fails on this implicit conversion.
        _critereElevageSource = critereElevageChoisi
        _critereElevageEnCours.CopyFrom(_critereElevageSource)
        Return _critereElevageEnCours
    End Function

    Public Overrides Function SupprimerElement(listeCriteres As System.Collections.IList, Optional test As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim listeMessageErreur As String = ""
        Try

            ' For three criteria where only the second is in use, the first and third have their
            ' deletes queued, the second is named in the message, and True is returned. With test
            ' set, the first criterion in use discards pending deletes and returns False instead.
            ' The loop leaves _critereElevageEnCours holding a copy of the last listed criterion.
            For Each critere As CritereElevage In listeCriteres
                _critereElevageEnCours = New CritereElevage
                _critereElevageEnCours.CopyFrom(critere)
                If Not IsCritereUtilise(_critereElevageEnCours.Code_critere_elevage) Then
                    SupprimerTraduction(_critereElevageEnCours.Code_critere_elevage)
                    db.CritereElevage.DeleteOnSubmit(critere)
                Else
                    listeMessageErreur &= critere.Nom & vbNewLine
                    If test Then
                        DiscardInsertsAndDeletes()
                        Return False
                    End If
                End If
            Next

            ' One submit commits all deletes queued by the loop.
            db.SubmitChanges()

            ' On affiche le message seulement si ce n'est pas un test

            If Not test Then
                If listeMessageErreur <> "" Then
                    Dim message As String = ""
                    If listeMessageErreur <> "" Then
                        message = Traduire("Impossible de supprimer critères d'élevage : ", False, False, "") & vbNewLine & listeMessageErreur & vbNewLine & Traduire("une production au moins travaille avec ces critères d'élevage !", False, False, "") & vbNewLine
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
            ' Matches on both code and table name, since codes from other tables share the
            ' Traduction table; this submits at once rather than with the caller's deletes.
            db.Traduction.DeleteAllOnSubmit(db.Traduction.Where(Function(ar) ar.Code = codeCritere And ar.Nom_table = "CRITERE_ELEVAGE"))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

End Class
