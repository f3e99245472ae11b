''' <summary>
''' Chooses the exporter for the base region: RenvoieExport returns a Galderex exporter when the
''' region's exchange type is 2 and otherwise picks by region code, as RenvoieExportExcel does among
''' Excel exporters.
''' </summary>
Public Class ExportCDCController

    Public Shared Function RenvoieExport() As ExportProduitOptimisation

        ' The exchange type is tested first, so a region coded 48 with exchange type 2 still gets
        ' the Galderex exporter.
        Select Case RegionRepository.GetElementByCode(CODE_REGION_BASE).Code_type_echange
            Case 2 'Galderex
                Return New ExportProduitOptimisationGalderex
        End Select

        Select Case CODE_REGION_BASE
            Case 48
                Return New ExportProduitOptimisationExcelBrinenix
            Case Else
                Return New ExportProduitOptimisationLibra
        End Select

    End Function

    Public Shared Function RenvoieExportExcel() As ExportProduitOptimisationExcel
        Dim region As Region = RegionRepository.GetElementByCode(CODE_REGION_BASE)

        Select Case CODE_REGION_BASE
            Case 48
                Return New ExportProduitOptimisationExcelBrinenix
            Case Else
                Return New ExportProduitOptimisationExcelTousClients
        End Select
    End Function
End Class
