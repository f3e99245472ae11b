' Patch 67 copies names into each EvremexCDC record: the regional CDC, packaging, presentation,
' tonnage and zone names are written into the record's own name columns. Each record is submitted
' on its own. The patch returns True only if every record was saved. Opening the context or
' reading the list can also fail, and the outer catch then returns False.
Imports LansaTro.Evremex

Public Class Patch67
    Inherits PatchCommun

    Public Sub New()

    End Sub

    Public Overrides Function GetNumeroPatch() As Integer
        GetNumeroPatch = 67
    End Function

    Public Overrides Function GetNomPatch() As String
        GetNomPatch = "Parametres des cdc"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Dim toutCopie As Boolean = True
            Using db As New Baseminenix
                ' ToList reads all the records before the loop starts, so the SubmitChanges calls
                ' inside the loop do not run during the query enumeration.
                Dim listeCdc = (From source In db.EvremexCDC).ToList
                For Each cpd In listeCdc
                    ' Each record has its own Try block, so a failing record is logged, its changes
                    ' are undone and it is skipped while the others go on; the patch then returns
                    ' False.
                    Try
                        ' If the linked regional CDC is missing, the stored regional CDC name is
                        ' left unchanged.
                        If Not IsNothing(cpd.EvremexCDCRegionalX) Then
                            cpd.Nom_evremex_CDC_regional = cpd.EvremexCDCRegionalX.Nom
                        End If
                        ' SingleOrDefault gives Nothing when no row matches, which clears the
                        ' name; two matching rows throw, and the record is then handled by the
                        ' catch below.
                        cpd.Nom_evremex_conditionnement_regional = (From source In db.EvremexConditionnementRegional Where source.Code_evremex_conditionnement_regional = cpd.Code_evremex_conditionnement_regional Select source.Nom).SingleOrDefault
                        cpd.Nom_evremex_presentation_regional = (From source In db.EvremexPresentationRegional Where source.Code_evremex_presentation_regional = cpd.Code_evremex_presentation_regional Select source.Nom).SingleOrDefault
                        cpd.Nom_evremex_tonnage_regional = (From source In db.EvremexTonnageRegional Where source.Code_evremex_tonnage_regional = cpd.Code_evremex_tonnage_regional Select source.Nom).SingleOrDefault
                        cpd.Nom_evremex_zone_regional = (From source In db.EvremexZoneRegional Where source.Code_evremex_zone_regional = cpd.Code_evremex_zone_regional Select source.Nom).SingleOrDefault
                        ' Submitting each record separately means the records already saved stay
                        ' saved even if a later one fails.
                        db.SubmitChanges()


                    Catch ex As Exception
                        EcritLog(ex.Message)
                        ' OverwriteCurrentValues reloads the failed record from the database, so
                        ' the next record's SubmitChanges does not try to save its rejected values
                        ' again.
                        db.Refresh(System.Data.Linq.RefreshMode.OverwriteCurrentValues, cpd)
                        toutCopie = False

                    End Try
                Next
            End Using

            Return toutCopie


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False

        End Try

    End Function
End Class
