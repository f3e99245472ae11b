' Reads, adds and deletes Indicateur rows through the shared db context, limited to indicators
' linked to the current application through IndicateurApplicationJalvelio rows. Each method logs
' its own name first. Read errors are reported and give back an empty default. Write errors are
' reported and the pending changes are discarded from the shared context. Adding saves the
' indicator first and then its link row, which is what makes it appear in the two queries.
Imports System.Linq.Expressions

Public Class IndicateurRepository


    Public Shared Function GetListeElements() As List(Of Indicateur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The join keeps indicators whose code has a link row for the current application, so
            ' an indicator with two such link rows is listed twice. The sort by NomAffichage runs
            ' in memory after the first ToList.
            Return (From source In db.Indicateur, app In db.IndicateurApplicationJalvelio
                  Where source.Code_indicateur = app.Code_indicateur AndAlso
                  app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                  Select source).ToList().OrderBy(Function(x) x.NomAffichage).ToList()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return ReturnDefautOnError(New List(Of Indicateur))
        End Try

    End Function
    Public Shared Function GetIndicateurByCode(codeIndicateur As Integer) As Indicateur
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Returns Nothing when the code has no link to the current application. On an
            ' exception it returns a new empty Indicateur instead.
            Return (From source In db.Indicateur, app In db.IndicateurApplicationJalvelio
                  Where source.Code_indicateur = app.Code_indicateur AndAlso
                  app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application AndAlso
                  source.Code_indicateur = codeIndicateur
                  Select source).FirstOrDefault
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return ReturnDefautOnError(New Indicateur)
        End Try

    End Function

    Public Shared Sub SupprimerElement(indicateur As Indicateur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            db.Indicateur.DeleteOnSubmit(indicateur)
            db.SubmitChanges()
        Catch ex As Exception
            ' Both discards clear what the failed delete left pending, so a later SubmitChanges on
            ' the shared context does not retry it.
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            DiscardUpdates()
        End Try

    End Sub

    Public Shared Function AjouterElement(indicateur As Indicateur) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Add your new Element to the Table
        indicateur.Statut = 1
        db.Indicateur.InsertOnSubmit(indicateur)
        ' Submit the change to the database.
        Try

            ' The indicator is submitted on its own first, so Code_indicateur holds its stored
            ' value before the link row copies it.
            db.SubmitChanges()
            Dim appIndicateur As New IndicateurApplicationJalvelio
            appIndicateur.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
            appIndicateur.Code_indicateur = indicateur.Code_indicateur
            appIndicateur.Statut = 1
            ' The link row is submitted right away so the new indicator is visible to the list and lookup queries.
            db.IndicateurApplicationJalvelio.InsertOnSubmit(appIndicateur)
            db.SubmitChanges()
            Return True
        Catch e As Exception
            ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            ' If only the second submit fails, the indicator from the first submit stays stored
            ' without a link row.
            DiscardInsertsAndDeletes()

        End Try
        Return False

    End Function
    ''' <summary>
    ''' What a failed read hands back: the default it is given.
    ''' </summary>
    Private Shared Function ReturnDefautOnError(Of T)(defaut As T) As T
        Return defaut
    End Function

End Class
