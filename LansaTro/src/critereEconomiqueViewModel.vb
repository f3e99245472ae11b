''' <summary>
''' Specializes CritereViewModel for economic criteria using a criterion being edited and a source
''' criterion. CreateNewCritere or OpenCritere sets both, and the save overrides validate the edited
''' criterion, copy it into the source and submit through the shared db context.
''' ModificationApportee compares the same pair, and the public properties let callers replace
''' either one directly. For certain roles, saves also store the name as translation data under
''' "CRITERE_ECONOMIQUE". Deletion removes translations and any criterion that no production uses,
''' and in test mode stops at the first criterion still in use.
''' </summary>
Public Class CritereEconomiqueViewModel
    Inherits CritereViewModel

#Region "Variables"

    ''' <summary>
    ''' After OpenCritere this is the caller's own instance, so saves change it in place.
    ''' </summary>
    Dim _critereEconomiqueSource As CritereEconomique
    Dim _critereEconomiqueEnCours As CritereEconomique


#End Region
    
    ''' <summary>
    ''' Setting this directly skips OpenCritere, so the two fields need not start as copies of each
    ''' other.
    ''' </summary>
    Public Property CritereEconomiqueSource() As CritereEconomique
        Get
            Return _critereEconomiqueSource
        End Get
        Set(ByVal value As CritereEconomique)
            _critereEconomiqueSource = value
        End Set
    End Property

    Public Property CritereEconomiqueEnCours() As CritereEconomique
        Get
            Return _critereEconomiqueEnCours
        End Get
        Set(ByVal value As CritereEconomique)
            _critereEconomiqueEnCours = value
        End Set
    End Property

#Region "Interface"
    Public Overrides Function AjouterElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' An invalid criterion returns False without touching the context.
        If _critereEconomiqueEnCours.Valider() Then
            ' The code is assigned before the copy, so both instances carry it.
            _critereEconomiqueEnCours.SetCodeCritere()
            _critereEconomiqueEnCours.Statut = 1
            _critereEconomiqueSource.CopyFrom(_critereEconomiqueEnCours)
            ' The edited criterion itself is queued for insert, after its values have been copied
            ' into the source.
            db.CritereEconomique.InsertOnSubmit(_critereEconomiqueEnCours)
            Try
                db.SubmitChanges()
                ' Translations are stored only after a successful submit and only for these roles;
                ' Or evaluates all three flags.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_critereEconomiqueEnCours.Code_critere_economique, _critereEconomiqueEnCours.Nom, "CRITERE_ECONOMIQUE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ' Dropping the failed insert keeps it from being sent again by the next
                ' SubmitChanges.
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    Public Overrides Function ModifierElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Validation takes True on the update path, and the existing code is kept.
        If _critereEconomiqueEnCours.Valider(True) Then
            _critereEconomiqueEnCours.Statut = 2
            ' The copy into the tracked source is what SubmitChanges persists.
            _critereEconomiqueSource.CopyFrom(_critereEconomiqueEnCours)
            Try
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_critereEconomiqueEnCours.Code_critere_economique, _critereEconomiqueEnCours.Nom, "CRITERE_ECONOMIQUE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    Public Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' For a new criterion the comparison is against a blank instance, so any entered field
        ' counts as a change.
        Return Not _critereEconomiqueEnCours.EstEgal(_critereEconomiqueSource)
    End Function

    Public Overrides Function CreateNewCritere() As Object
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _critereEconomiqueEnCours = New CritereEconomique
        _critereEconomiqueSource = New CritereEconomique
        Return _critereEconomiqueEnCours
    End Function

    Public Overrides Function OpenCritere(ByVal critereEconomiqueChoisi As Object) As Object
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _critereEconomiqueEnCours = New CritereEconomique
        ' The argument is converted implicitly from Object, which throws unless it is a
        ' CritereEconomique.
        _critereEconomiqueSource = critereEconomiqueChoisi
        _critereEconomiqueEnCours.CopyFrom(_critereEconomiqueSource)
        Return _critereEconomiqueEnCours
    End Function

#End Region

    ''' <summary>
    ''' With test True the method returns False at the first criterion in use and shows no message;
    ''' otherwise criteria in use are named in a message and the rest are deleted.
    ''' </summary>
    Public Overrides Function SupprimerElement(ByVal listeCriteres As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim retourMsg As String = ""
        Try
            'on parcourt la liste des critères économiques à supprimer
            For Each crit As CritereEconomique In listeCriteres
                _critereEconomiqueEnCours = New CritereEconomique
                _critereEconomiqueEnCours.CopyFrom(crit)

                If Not CritereEconomiqueProductionRepository.IsCritereUtilise(_critereEconomiqueEnCours.Code_critere_economique) Then
                    ' Translations are committed separately first; a failure returns False before
                    ' any criterion delete is submitted.
                    If Not SupprimerTraduction(_critereEconomiqueEnCours.Code_critere_economique) Then
                        Return False
                    End If
                    db.CritereEconomique.DeleteOnSubmit(crit)
                Else
                    retourMsg = retourMsg & crit.Nom & vbCrLf
                    If (test) Then
                        Return False
                    End If
                End If

            Next
            ' Commits all queued deletes at once; an exception discards them.
            db.SubmitChanges()
            If Not test Then
                ' Example: deleting X, used by a production, and Y commits Y and names only X.
                If retourMsg <> "" Then
                    Dim tampon As String = ""
                    If retourMsg <> "" Then
                        tampon = TraitementChaines.Traduire("Impossible de supprimer critères économiques : ") & vbCrLf & retourMsg & vbCrLf & TraitementChaines.Traduire("une production au moins travaille avec ces critères économiques !") & vbCrLf
                    End If

                    FunctionsApplication.MsgBox(tampon, MsgBoxStyle.OkOnly)
                Else
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Suppression effectuée !"), MsgBoxStyle.OkOnly)
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Overrides Function SupprimerTraduction(ByVal codeCritere As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Matches translation rows by code under "CRITERE_ECONOMIQUE", the same table name
            ' used when saving.
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction Where ar.Code = codeCritere And ar.Nom_table = "CRITERE_ECONOMIQUE")
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
End Class
