' Manages the creation, editing and deletion of workshop (Atelier) records, together with their
' linked races, indicators, rearing systems and translations. Each edit session keeps two objects:
' _atelierSource, which is the persisted entity, and _atelierEnCours, which is the copy the screen
' edits. CreateNewAtelier or OpenAtelier must run first, because saving, comparing and loading
' races all dereference both fields. Saves copy the working object onto the source before
' SubmitChanges. Race choices are loaded by ChargerListeRaces, toggled through
' RafraichitListeRaces and written by SauvegarderRaces.
Imports System.Data.SqlServerCe
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins de code
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins de code
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins de code
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins de code
Public Class AtelierViewModel
    Implements IViewModel

    ''' <summary>
    ''' Working copy bound to the screen; SupprimerElement also reuses it as a scratch object so the
    ''' deletion helpers can read Code_atelier.
    ''' </summary>
    Private _atelierEnCours As Atelier
    ''' <summary>
    ''' Entity that is inserted or submitted; after OpenAtelier it is the very object the caller
    ''' passed in, not a copy.
    ''' </summary>
    Private _atelierSource As Atelier

#Region "Propriétés"
    Public ReadOnly Property AtelierEnCours() As Atelier
        Get
            Return _atelierEnCours
        End Get
    End Property

    Public Shared ReadOnly Property GetListeElements() As System.Collections.IList
        Get
            Return AtelierRepository.GetListeElementsInterface
        End Get
    End Property

    Public Shared ReadOnly Property GetListeElementsEvremex As List(Of Atelier)
        Get
            Return AtelierRepository.GetListeElementsEvremex
        End Get
    End Property

    Private ReadOnly Property IViewModel_GetListeElements() As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements
        End Get
    End Property

    ''' <summary>
    ''' Returns workshop codes as integers, not Atelier objects, filtered by the given presentation
    ''' codes.
    ''' </summary>
    Public Shared ReadOnly Property GetListeAteliersDispoByPresentations(listePresentations As List(Of Integer)) As List(Of Integer)
        Get
            Return AtelierRepository.GetListeAteliersDispoByPresentations(listePresentations)
        End Get
    End Property
#End Region

#Region "Méthodes"
    Public Shared Function GetListeElementsUtiliseByInterface() As List(Of Atelier)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return AtelierRepository.GetListeElementsUtiliseByInterface()
    End Function

    Public Shared Function GetListeElementsUtilise() As List(Of Atelier)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return AtelierRepository.GetListeElementsUtilise()
    End Function

    ''' <summary>
    ''' Any repository exception is logged and turned into Nothing, so callers must test for Nothing
    ''' rather than catch.
    ''' </summary>
    Public Shared Function GetElementByCode(ByVal codeElement As Integer) As Atelier
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Return AtelierRepository.GetElementByCode(codeElement)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validation runs with False here and with True in ModifierElement. The code is assigned
    ''' before the copy, so the inserted source and the translation key share the same Code_atelier.
    ''' </summary>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If AtelierEnCours.Valider(False) Then
            AtelierEnCours.SetCodeAtelier()
            AtelierEnCours.Statut = StatutEnregistrement.Ajoute
            ' The source, not the working copy, is queued for insert, so the working copy stays
            ' detached and can keep being edited.
            _atelierSource.CopyFrom(_atelierEnCours)
            db.Atelier.InsertOnSubmit(_atelierSource)
            Try
                db.SubmitChanges()
                ' The atelier row is committed before this point, so translation and race saves
                ' run only after a successful insert.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(AtelierEnCours.Code_atelier), AtelierEnCours.Nom, "ATELIER", "")
                End If
                SauvegarderRaces()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only ADMINISTRATEUR or DEVELOPPEUR users write the atelier row itself. An
    ''' EST_RESPONSABLE_NATION user still gets the translated name and the race list saved, and the
    ''' method returns True.
    ''' </summary>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If AtelierEnCours.Valider(True) Then
                If ADMINISTRATEUR Or DEVELOPPEUR Then
                    AtelierEnCours.Statut = StatutEnregistrement.AModifier
                    _atelierSource.CopyFrom(_atelierEnCours)
                    db.SubmitChanges()
                End If
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(AtelierEnCours.Code_atelier), AtelierEnCours.Nom, "ATELIER", "")
                End If
                SauvegarderRaces()
                Return True
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Any exception from validation, submit, translation or races ends here and returns
            ' False.
            DiscardUpdates()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' With test True, the first atelier that is in use stops the loop and returns False, and no
    ''' message box is shown. With test False, blocked names are collected and the others are still
    ''' deleted. Example: with ateliers A, B and C where only B has a breeder, A and C are deleted,
    ''' B is listed in the message, and the result is False.
    ''' </summary>
    Public Function SupprimerElement(ByVal listeAteliers As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim message As String = ""
        _atelierEnCours = New Atelier
        Dim nbre As Integer
        Dim msgSuppStock As String = ""
        Try
            For Each apSel As Atelier In listeAteliers
                Dim code_a As Integer = apSel.Code_atelier
                ' CopyFrom must come before the helper calls, because SupprimerRaces,
                ' SupprimerIndicataurs and SupprimerSystemesDElevage all read Code_atelier from
                ' _atelierEnCours.
                _atelierEnCours.CopyFrom(CType(apSel, Atelier))
                'on vérifie que l'Atelier n'est pas utilisé
                If Not AtelierEleveurRepository.IsAtelierUtilise(code_a) Then
                    'on vérifie qu'il ne soit pas utilisé dans un rationnement
                    nbre = (From prod In db.Production Where prod.Code_atelier = _atelierEnCours.Code_atelier).Count
                    ' Dependent rows go first. SupprimerIndicataurs, SupprimerSystemesDElevage and
                    ' SupprimerTraduction each call SubmitChanges themselves, so those rows are
                    ' committed before the atelier delete is submitted after the loop.
                    If nbre = 0 Then
                        SupprimerRaces()
                        SupprimerIndicataurs()
                        SupprimerSystemesDElevage()
                        SupprimerTraduction(code_a)
                        db.Atelier.DeleteOnSubmit(CType(apSel, Atelier))
                    Else
                        msgSuppStock &= apSel.Nom & vbCrLf
                        If test Then
                            ' In test mode, dependent deletions made for earlier ateliers in the
                            ' list have already passed through their own SubmitChanges calls.
                            DiscardInsertsAndDeletes()
                            Return False
                        End If
                    End If
                Else
                    message &= apSel.Nom & vbCrLf
                    If test Then
                        DiscardInsertsAndDeletes()
                        Return False
                    End If
                End If
            Next

            ' Runs even when some ateliers were blocked, so the deletable ones are committed
            ' before the error message is built.
            db.SubmitChanges()
            If Not test Then
                ' The two blocked lists are reported in one box, breeder usage first and then
                ' production usage, and either one makes the result False.
                If message <> "" Or msgSuppStock <> "" Then
                    Dim gererMsg As String = ""
                    If message <> "" Then
                        gererMsg = Traduire("Impossible de supprimer ateliers : ", False, False, "") & vbCrLf & message & vbCrLf & Traduire("un éleveur au moins en fait partie !", False, False, "") & vbCrLf
                    End If
                    If msgSuppStock <> "" Then
                        gererMsg &= Traduire("Impossible de supprimer ateliers : ", False, False, "") & vbCrLf & msgSuppStock & vbCrLf & Traduire("une production au moins en fait partie !", False, False, "")
                    End If
                    MsgBox(gererMsg, MsgBoxStyle.OkOnly, Nothing)
                    Return False
                Else
                    MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Rebuilds both race lists from the full race catalogue, so both lists hold the same Race
    ''' instances. Example: catalogue {0, 3, 5, 7} with stored races {3, 5} gives selected {0, 3,
    ''' 5}; for an administrator the active set is {3, 5, 7}, and for anyone else nothing is active.
    ''' </summary>
    Public Shadows Function ChargerListeRaces() As List(Of Race)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            _atelierSource.ListeRaces = New List(Of Race)()
            _atelierEnCours.ListeRaces = New List(Of Race)()
            Dim toutesRaces As List(Of Race) = RaceViewModel.GetListeElements()
            Dim idRaces As New List(Of Integer)
            ' Reads stored links by the source's code; for a new atelier this is whatever code the
            ' fresh Atelier holds.
            Dim racesAtelier As List(Of RaceAtelier) = RaceAtelierRepository.GetListeRacesByAtelier(_atelierSource.Code_atelier)
            If racesAtelier.Count > 0 Then
                idRaces = racesAtelier.Select(Function(source As RaceAtelier) source.Code_race).ToList()
            End If

            For Each uneRace As Race In toutesRaces
                ' Race code 0 is always selected and, below, never active, so it cannot be
                ' unticked.
                If idRaces.Contains(uneRace.Code_race) Or uneRace.Code_race = 0 Then
                    uneRace.Etat.EstSelectionne = True
                    _atelierSource.ListeRaces.Add(uneRace)
                    _atelierEnCours.ListeRaces.Add(uneRace)
                Else
                    uneRace.Etat.EstSelectionne = False
                End If
                If uneRace.Code_race = 0 Then
                    uneRace.Etat.EstActive = False
                Else
                    uneRace.Etat.EstActive = True
                End If
                ' Non-administrators get every race read-only, which also blocks them in
                ' RafraichitListeRaces, since that method acts only on active races.
                If Not ADMINISTRATEUR Then
                    uneRace.Etat.EstActive = False
                End If
            Next

            Return toutesRaces.ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    Private Sub SauvegarderRaces()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaceAtelierRepository.SauvegarderRaces(_atelierEnCours.Code_atelier, _atelierEnCours.ListeRaces)
    End Sub

    ''' <summary>
    ''' Deletes translations keyed by the atelier code and table name "ATELIER", the same key
    ''' written in AjouterElement and ModifierElement. Unlike the two helpers below, it reports
    ''' failure by returning False instead of rethrowing.
    ''' </summary>
    Public Function SupprimerTraduction(ByVal codeAtelier As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.Traduction.DeleteAllOnSubmit(From ar As Traduction In db.Traduction Where ar.Code = codeAtelier And ar.Nom_table = "ATELIER")
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Private Sub SupprimerRaces()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaceAtelierRepository.SupprimerRaces(_atelierEnCours.Code_atelier)
    End Sub

    ''' <summary>
    ''' Rethrows after logging, so SupprimerElement's own catch returns False for the whole batch.
    ''' </summary>
    Private Sub SupprimerIndicataurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.IndicateurAtelier.DeleteAllOnSubmit(From ar As IndicateurAtelier In db.IndicateurAtelier Where ar.Code_atelier = _atelierEnCours.Code_atelier)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Throw
        End Try
    End Sub

    Private Sub SupprimerSystemesDElevage()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.AtelierSystemeElevage.DeleteAllOnSubmit(From ase As AtelierSystemeElevage In db.AtelierSystemeElevage Where ase.Code_atelier = _atelierEnCours.Code_atelier)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Compares the working copy against the source with EstEgal; this is meaningful only after
    ''' CreateNewAtelier or OpenAtelier.
    ''' </summary>
    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return Not _atelierEnCours.EstEgal(_atelierSource)
    End Function

    ''' <summary>
    ''' Both objects start empty, so ModificationApportee reports no change until the screen edits
    ''' _atelierEnCours.
    ''' </summary>
    Public Function CreateNewAtelier() As Atelier
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _atelierEnCours = New Atelier
        _atelierSource = New Atelier
        Return _atelierEnCours
    End Function

    ''' <summary>
    ''' Edits go to a copy, and the chosen object changes only when ModifierElement copies them
    ''' back.
    ''' </summary>
    Public Function OpenAtelier(ByVal atelierChoisi As Atelier) As Atelier
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _atelierEnCours = New Atelier
        _atelierSource = atelierChoisi
        _atelierEnCours.CopyFrom(_atelierSource)
        Return _atelierEnCours
    End Function

    ''' <summary>
    ''' Applies one checkbox change. Only the race whose code matches and that is active is acted
    ''' on: if it is selected it is added to _atelierEnCours.ListeRaces, otherwise it is removed.
    ''' Example: an administrator ticks race 7, EstSelectionne is True, and race 7 is appended. The
    ''' list passed in is returned unchanged.
    ''' </summary>
    Public Shadows Function RafraichitListeRaces(ByVal listeSource As List(Of Race), ByVal code As Integer) As List(Of Race)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        For Each uneRace As Race In listeSource
            If uneRace.Code_race = code And uneRace.Etat.EstActive Then
                If uneRace.Etat.EstSelectionne Then
                    _atelierEnCours.ListeRaces.Add(uneRace)
                Else
                    _atelierEnCours.ListeRaces.Remove(uneRace)
                End If
            End If
        Next
        Return listeSource
    End Function

    Public Shared Sub VerifierCoherenceAtelier()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AtelierEleveurRepository.VerifierCoherenceAtelier()
    End Sub
End Class
