' Manages breed (Race) records for a list and edit screen. Shared functions read breeds through
' the data context db. An instance keeps two copies of the breed being edited: _raceSource, the
' entity db saves, and _raceEnCours, the working copy the screen changes. Callers must first call
' CreateNewRace or OpenRace to set both fields. Saving copies the working copy onto the source,
' submits it, then rewrites the breed's workshop links and, for some roles, its translation.
Imports System.Reflection

Public Class RaceViewModel
    Implements IViewModel

    ''' <summary>
    ''' Working copy edited by the screen. SupprimerElement also replaces it with a fresh copy of
    ''' each breed it processes.
    ''' </summary>
    Private _raceEnCours As Race
    ''' <summary>
    ''' Entity that db inserts or updates. Edits reach it only through CopyFrom from _raceEnCours,
    ''' just before each save.
    ''' </summary>
    Private _raceSource As Race

    Public Shared Function GetListeElements() As List(Of Race)
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' The first ToList loads every row, so the sort by RaceGenerique then NomTraduction
            ' runs in memory. On any error the caller gets Nothing, not an empty list.
            Dim res = (From prod In db.Race
                Select prod).ToList.OrderBy(Function(x) x.RaceGenerique).ThenBy(Function(x) x.NomTraduction).ToList
            Return res
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Private ReadOnly Property GetListeElements1() As IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property


    Public Shared Function GetListeElementsByAtelier(codeAtelier As Integer) As List(Of Race)
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Dim listeAteliers = RaceAtelierRepository.GetListeRacesByAtelier(codeAtelier)

            ' Gives one breed per link returned by the repository, sorted the same way as
            ' GetListeElements.
            Dim listeRaces = (From source In listeAteliers
                Select
                    source.RaceX).ToList.OrderBy(Function(x) x.RaceGenerique).ThenBy(Function(x) x.NomTraduction).ToList


            Return listeRaces
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function GetElementByCode(codeElement As Integer) As Race
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' SingleOrDefault returns Nothing when no breed has this code. More than one match
            ' throws, and the Catch below also returns Nothing.
            Dim res = (From source In db.Race
                                Where source.Code_race = codeElement
                                Select source).SingleOrDefault()
            Return res
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' Valider is called without an argument here, while ModifierElement passes True.
        If _raceEnCours.Valider() Then
            ' The code is assigned before CopyFrom, so the source entity and the translation
            ' record both get the new code.
            _raceEnCours.SetCodeRace()
            _raceEnCours.Statut = 1
            _raceSource.CopyFrom(_raceEnCours)
            ' The source entity is queued for insert, not the working copy, so db tracks it for
            ' later updates.
            db.Race.InsertOnSubmit(_raceSource)
            Try
                db.SubmitChanges()
                SauvegarderAteliers()

                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_raceEnCours.Code_race, _raceEnCours.Nom, "RACE", "")
                End If

                Return True
            Catch ex As Exception
                ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                ' Drops the pending insert so a later SubmitChanges does not try it again.
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        If _raceEnCours.Valider(True) Then
            _raceEnCours.Statut = 2
            _raceSource.CopyFrom(_raceEnCours)
            Try
                db.SubmitChanges()

                SauvegarderAteliers()

                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_raceEnCours.Code_race, _raceEnCours.Nom, "RACE", "")
                End If
                Return True
            Catch ex As Exception
                ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                ' Drops the pending updates so a failed save does not linger on db.
                DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    Public Function SupprimerElement(listeRaces As IList, Optional test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim traduction As String = ""
        Dim traduction2 As String = ""

        ' One transaction for the whole list: FinirTransaction rolls back whatever was not
        ' committed, so an early return or an error leaves every breed and its links as they were.
        Dim connexionOuverteIci As Boolean = DebuterTransaction()
        Try
            ' The fresh copy exists because SupprimerAteliers and SupprimerTraduction read the
            ' code from _raceEnCours.
            For Each r As Race In listeRaces
                _raceEnCours = New Race
                _raceEnCours.CopyFrom(r)

                ' A breed is deleted only when neither repository reports it in use. Breeds used
                ' by a workshop link go into traduction2, and breeds used by a breeder go into
                ' traduction.
                If Not (RaceAtelierRepository.IsRaceUtilise(_raceEnCours.Code_race)) Then
                    If Not (AtelierEleveurRepository.IsRaceUtilise(_raceEnCours.Code_race)) Then

                        SupprimerAteliers()
                        SupprimerTraduction(_raceEnCours.Code_race)
                        db.Race.DeleteOnSubmit(r)

                    Else
                        traduction &= r.Nom & vbCrLf
                        ' In test mode, the first breed in use stops the whole call. Example: for
                        ' [A unused, B used], A's delete is queued, then B discards it and returns
                        ' False, so nothing is committed.
                        If test Then
                            DiscardInsertsAndDeletes()
                            Return False
                        End If
                    End If

                Else
                    traduction2 &= r.Nom & vbCrLf
                    If test Then
                        DiscardInsertsAndDeletes()
                        Return False
                    End If
                End If

            Next

            ' Deletes, link removals and translation removals all commit together here.
            db.SubmitChanges()
            db.Transaction.Commit()
            If Not (test) Then
                ' Outside test mode, breeds that were skipped are reported, with both messages
                ' joined when both lists are non-empty.
                If traduction <> "" Or traduction2 <> "" Then
                    Dim message As String = ""
                    If traduction <> "" Then
                        message = Traduire("Impossible de supprimer races : ") & vbCrLf _
                                  & traduction & vbCrLf _
                                  & Traduire("un éleveur au moins en fait partie !") & vbCrLf
                    End If

                    If traduction2 <> "" Then
                        message = message & Traduire("Impossible de supprimer races : ") & vbCrLf _
                                  & traduction2 & vbCrLf _
                                  & Traduire("un atelier au moins en fait partie !")
                    End If

                    MsgBox(message)
                Else
                    ' Shown only when no breed was skipped.
                    MsgBox(Traduire("Suppression effectuée !"))
                End If

            End If
            ' Returns True even when some breeds were skipped.
            Return True
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        Finally
            ' Passes on what DebuterTransaction returned, and runs on every exit path, including
            ' the early returns.
            FinirTransaction(connexionOuverteIci)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds both workshop lists from scratch. With ajout True, existing links are ignored, so
    ''' only the workshop with code 0 is preselected.
    ''' </summary>
    Public Function ChargerListeAteliers(Optional ajout As Boolean = False) As List(Of Atelier)
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            _raceSource.ListeAteliers = New List(Of Atelier)
            _raceEnCours.ListeAteliers = New List(Of Atelier)


            Dim listeAteliers = CType(AtelierViewModel.GetListeElements, List(Of Atelier))

            Dim listeAteliersLies As New List(Of Integer)
            Dim listeAteliersLiesAObjets = RaceAtelierRepository.GetListeAteliersByRace(_raceSource.Code_race)

            ' Uses And, so both sides are always evaluated.
            If listeAteliersLiesAObjets.Count > 0 And Not ajout Then
                listeAteliersLies = (From source In listeAteliersLiesAObjets
                    Select
                        source.Code_atelier).ToList
            End If

            For Each a As Atelier In listeAteliers
                ' Code 0 is always selected. The same Atelier instance goes into both lists, so
                ' the source and the working copy share objects.
                If listeAteliersLies.Contains(a.Code_atelier) Or a.Code_atelier = 0 Then
                    a.Etat.EstSelectionne = True
                    _raceSource.ListeAteliers.Add(a)
                    _raceEnCours.ListeAteliers.Add(a)
                Else
                    a.Etat.EstSelectionne = False
                End If
                ' Every workshop is marked active, which RafraichitListeAteliers requires before
                ' it acts on one.
                a.Etat.EstActive = True

            Next

            Return listeAteliers.ToList


        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Sub SauvegarderAteliers()
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' Hands the working copy's code and workshops to the repository. Both save methods call
        ' this after their own SubmitChanges.
        RaceAtelierRepository.SauvegarderAteliers(_raceEnCours.Code_race, _raceEnCours.ListeAteliers)
    End Sub

    Public Sub SupprimerAteliers()
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' Called per breed inside SupprimerElement's transaction.
        RaceAtelierRepository.SupprimerAteliers(_raceEnCours.Code_race)
    End Sub

    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' Gives True when Race.EstEgal reports a difference between the working copy and the
        ' source.
        Return Not (_raceEnCours.EstEgal(_raceSource))
    End Function

    Public Function CreateNewRace() As Race
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        _raceEnCours = New Race
        _raceSource = New Race()
        Return _raceEnCours
    End Function

    Public Function OpenRace(raceChoisi As Race) As Race
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        _raceEnCours = New Race
        _raceSource = raceChoisi
        _raceEnCours.CopyFrom(_raceSource)

        Return _raceEnCours
    End Function

    ''' <summary>
    ''' Keeps the working copy in step with a toggled checkbox. Only active workshops matching the
    ''' code are added or removed. Example: unchecking code 5 removes that workshop from
    ''' _raceEnCours.ListeAteliers.
    ''' </summary>
    Public Function RafraichitListeAteliers(listeSource As List(Of Atelier), code As Integer) As List(Of Atelier)
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        For Each c As Atelier In listeSource
            If c.Code_atelier = code And c.Etat.EstActive = True Then
                If c.Etat.EstSelectionne Then
                    _raceEnCours.ListeAteliers.Add(c)
                Else
                    _raceEnCours.ListeAteliers.Remove(c)
                End If
            End If
        Next

        Return listeSource
    End Function

    Public Function SupprimerTraduction(codeProduction As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' Converts both codes to Double before comparing. Then it deletes every translation
            ' row for this code whose table is "RACE".
            db.Traduction.DeleteAllOnSubmit((From source In db.Traduction Where CDbl(source.Code) = CDbl(codeProduction) _
                                                                                And source.Nom_table = "RACE"))

            ' Submits immediately, so inside SupprimerElement this runs within the open
            ' transaction.
            db.SubmitChanges()
            Return True

        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
End Class
