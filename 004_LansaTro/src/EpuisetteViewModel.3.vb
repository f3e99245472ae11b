Imports Microsoft.Win32
Imports System.Windows.Threading
Imports LansaTro.Logger
Imports LansaTro.Declarations

Partial Public Class EpuisetteViewModel

#Region "Fonctions"
    ''' <summary>
    ''' Only entries from the local technician and region are replaced; other users' rations for
    ''' this unit are kept.
    ''' </summary>
    Private Sub SauvegarderRation(ration As List(Of QuantiteProduitEpuisette))
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            db.QuantiteProduitEpuisette.DeleteAllOnSubmit((From pe As QuantiteProduitEpuisette In db.QuantiteProduitEpuisette Where pe.Code_epuisette = EpuisetteEnCours.Code_epuisette And pe.Code_user = CODE_TECHNICIEN_BASE And pe.Code_region_user = CODE_REGION_BASE))
            ' Deletes are committed before any insert, so a failed insert leaves the old ration
            ' already removed.
            db.SubmitChanges()
            For Each qpe In ration
                qpe.Code_epuisette = EpuisetteEnCours.Code_epuisette
                qpe.Statut = 1
                db.QuantiteProduitEpuisette.InsertOnSubmit(qpe)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            ' Pending changes are cleared so a later SubmitChanges does not retry them.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
#End Region

End Class
