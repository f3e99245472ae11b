' Reads, adds, updates and deletes Parametre rows through the shared db context. The change
' methods submit whatever the context is tracking and discard pending changes on failure,
' returning False. Deletion first removes the parameter's workshop links, net-type links and
' translations, and only then the row itself.
Namespace BaseRepository
Public Class ParametreRepository

#Region "Lecture"

    Public Shared Function GetListeElements() As List(Of Parametre)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim items = (From source In db.Parametre
                         Select source).ToList

            ' The sort by NomTraduction runs in memory, after all rows have been loaded by ToList.
            Return items.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    Public Shared Function GetElementByCode(codeElement As Integer) As Parametre
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim item = (From source In db.Parametre
                         Where source.Code_parametre = codeElement
                         Select source).SingleOrDefault
            Return item
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Ajout"

    ''' <summary>
    ''' On failure both pending inserts/deletes and pending updates are discarded. A failed add
    ''' therefore also drops any unrelated edits still tracked by the context.
    ''' </summary>
    Friend Shared Function AjouterElement(parametreSource As Parametre) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.Parametre.InsertOnSubmit(parametreSource)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            DiscardUpdates()
            Return False
        End Try
    End Function

#End Region

#Region "Modification"

    ''' <summary>
    ''' Takes no argument. The caller edits an entity loaded through db and then calls this method,
    ''' which submits every change the context tracks.
    ''' </summary>
    Friend Shared Function ModifierElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            DiscardUpdates()
            Return False
        End Try
    End Function

#End Region

#Region "Suppression"

    ''' <summary>
    ''' OrElse stops at the first cleanup step that fails. SupprimerAteliers has already submitted
    ''' its own deletion, so a failure in a later step does not bring those workshop links back.
    ''' </summary>
    Public Shared Function SupprimerElement(item As Parametre) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try

            ' Supprimer les associations dans les tables de liaison
            If Not ParametreAtelierRepository.SupprimerAteliers(item.Code_parametre) OrElse
               Not ParametreTypeEpuisetteRepository.SupprimerTypeEpuisettes(item.Code_parametre) OrElse
               Not SupprimerTraduction(item.Code_parametre) Then
                DiscardInsertsAndDeletes()
                Return False
            End If

            ' Supprimer
            db.Parametre.DeleteOnSubmit(item)

            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
        End Try
        ' Reached only through the Catch block, after the exception has been logged.
        Return False
    End Function

#End Region

#Region "Traduction"

    ''' <summary>
    ''' Returns True whenever TraductionRepository.SupprimerTraduction completes without throwing,
    ''' whatever that call did.
    ''' </summary>
    Public Shared Function SupprimerTraduction(codeParametre As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            TraductionRepository.SupprimerTraduction(codeParametre, "PARAMETRE", "")
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
