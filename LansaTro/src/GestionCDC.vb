' Clears references in EvremexCDC rows of the base region that point to codes missing from the
' matching regional tables. ValiderTablesRegionaux runs five checks (presentation, tonnage, zone,
' conditionnement and CDC). Each check follows one pattern: load the region's valid codes, select
' the rows whose reference is not among them, reset that reference, then submit. The checks share
' only the database and CODE_REGION_BASE.
Imports System.Reflection.MethodBase

Public Class GestionCDC
    ''' <summary>
    ''' The checks run one after another. Each catches and logs its own exceptions, so a failure in
    ''' one table still lets the later ones run.
    ''' </summary>
    Public Shared Sub ValiderTablesRegionaux()
        EcritFunctionName(GetCurrentMethod)
        ValiderTablePresentation()
        ValiderTableTonnage()
        ValiderTableZone()
        ValiderTableConditionnement()
        ValiderTableCDC()
    End Sub
   
    Private Shared Sub ValiderTablePresentation()
        EcritFunctionName(GetCurrentMethod)
        Try
            ' Each check opens a fresh context, so its resets are submitted on their own, and an
            ' earlier submit stays in place if a later check fails.
            Using db As New Basesandeasy
                ' If the region has no presentation codes, this list is empty and every EvremexCDC
                ' row of that region is reset below.
                Dim codeRegional = (From source In db.EvremexPresentationRegional
                           Where source.Code_region = CODE_REGION_BASE
                           Select source.Code_evremex_presentation_regional).ToList
                ' Example: with valid codes {3, 5}, a row with code 7 is selected and set to 0,
                ' while a row with 5 is left alone. Rows already at 0 are selected again unless 0
                ' is itself a valid code.
                Dim listeCDC = (From source In db.EvremexCDC
                    Where source.Code_region_user = CODE_REGION_BASE And _
                           Not codeRegional.Contains(source.Code_evremex_presentation_regional)
                               Select source).ToList

                For Each element In listeCDC
                    element.Code_evremex_presentation_regional = 0
                Next


                ' All resets go out in one submit. Without it, the changes made to the loaded rows
                ' would be dropped when the context is disposed.
                db.SubmitChanges()

            End Using
        Catch ex As Exception
            ' The error is logged and sent, then swallowed, so the caller never sees it.
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

    Private Shared Sub ValiderTableTonnage()
        EcritFunctionName(GetCurrentMethod)
        Try
            Using db As New Basesandeasy
                Dim codeRegional = (From source In db.EvremexTonnageRegional
                           Where source.Code_region = CODE_REGION_BASE
                           Select source.Code_evremex_tonnage_regional).ToList
                Dim listeCDC = (From source In db.EvremexCDC
                    Where source.Code_region_user = CODE_REGION_BASE And _
                           Not codeRegional.Contains(source.Code_evremex_tonnage_regional)
                               Select source).ToList

                For Each element In listeCDC
                    element.Code_evremex_tonnage_regional = 0
                Next


                db.SubmitChanges()

            End Using
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

    

    Private Shared Sub ValiderTableZone()
        EcritFunctionName(GetCurrentMethod)
        Try
            Using db As New Basesandeasy
                Dim codeRegional = (From source In db.EvremexZoneRegional
                           Where source.Code_region = CODE_REGION_BASE
                           Select source.Code_evremex_zone_regional).ToList
                Dim listeCDC = (From source In db.EvremexCDC
                    Where source.Code_region_user = CODE_REGION_BASE And _
                           Not codeRegional.Contains(source.Code_evremex_zone_regional)
                               Select source).ToList

                For Each element In listeCDC
                    element.Code_evremex_zone_regional = 0
                Next


                db.SubmitChanges()

            End Using
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

    

    Private Shared Sub ValiderTableConditionnement()
        EcritFunctionName(GetCurrentMethod)
        Try
            Using db As New Basesandeasy
                Dim codeRegional = (From source In db.EvremexConditionnementRegional
                               Where source.Code_region = CODE_REGION_BASE
                               Select source.Code_evremex_conditionnement_regional).ToList
                Dim listeCDC = (From source In db.EvremexCDC
                    Where source.Code_region_user = CODE_REGION_BASE And _
                           Not codeRegional.Contains(source.Code_evremex_conditionnement_regional)
                               Select source).ToList

                For Each element In listeCDC
                    element.Code_evremex_conditionnement_regional = 0
                Next

                db.SubmitChanges()
            End Using
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

    Private Shared Sub ValiderTableCDC()
        EcritFunctionName(GetCurrentMethod)
        Try
            Using db As New Basesandeasy
                ' Here the valid set comes from Code_evremex_CDC, and the reference it is checked
                ' against is nullable.
                Dim codeRegional As List(Of Integer) = (From source In db.EvremexCDCRegional
                                Where source.Code_region = CODE_REGION_BASE
                                Select source.Code_evremex_CDC).ToList
                ' GetValueOrDefault turns a null reference into 0. Rows that are already null are
                ' therefore matched whenever 0 is not a valid code, and they are set to Nothing
                ' again.
                Dim listeCDC = (From source In db.EvremexCDC
                    Where source.Code_region_user = CODE_REGION_BASE And _
                           Not codeRegional.Contains(source.Code_evremex_CDC_regional.GetValueOrDefault)
                               Select source).ToList

                For Each element In listeCDC
                    element.Code_evremex_CDC_regional = Nothing
                Next
                db.SubmitChanges()
            End Using
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

End Class
