Imports System.Reflection

''' <summary>
''' Reads the optional modules (MODULE_REGIONAL) and their grants to regions
''' (MODULE_REGIONAL_REGION) and technicians (MODULE_REGIONAL_TECHNICIEN).
''' </summary>
Public Class ModuleRegionalRepository

    ''' <summary>
    ''' Lists every module, ordered by Code_module_regional. A failed query is logged and returns an
    ''' empty list, so an empty result can mean either no modules or an error.
    ''' </summary>
    Public Shared Function GetListeElements() As List(Of ModuleRegional)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Return (From m In db.ModuleRegional Order By m.Code_module_regional Select m).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of ModuleRegional)
        End Try
    End Function

    Public Shared Function GetElementByCode(ByVal codeModule As Integer) As ModuleRegional
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' SingleOrDefault returns Nothing when no module has this code. Two matching rows
            ' throw instead, and the catch logs that and also returns Nothing.
            Return (From m In db.ModuleRegional Where m.Code_module_regional = codeModule Select m).SingleOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeElementsByCodeRegion(ByVal codeRegion As Integer) As List(Of ModuleRegionalRegion)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' Lists the grants of every module to one region. There is no Order By, so the order
            ' is whatever the database returns. An error gives an empty list.
            Return (From m In db.ModuleRegionalRegion Where m.Code_region = codeRegion Select m).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of ModuleRegionalRegion)
        End Try
    End Function

    ''' <summary>The base region's grant of the module, or Nothing.</summary>
    Public Shared Function GetListeElementByCode(ByVal codeModule As Integer) As ModuleRegionalRegion
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' FirstOrDefault, unlike the SingleOrDefault in GetElementByCode, accepts duplicate
            ' grants and returns the first row returned, with no ordering applied.
            Return (From m In db.ModuleRegionalRegion
                    Where m.Code_module_regional = codeModule And m.Code_region = CODE_REGION_BASE
                    Select m).FirstOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>The base technician's grant of the module in the base region, or Nothing.</summary>
    Public Shared Function GetListeElementTechnicienByCode(ByVal codeModule As Integer) As ModuleRegionalTechnicien
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' Module, technician and region must all match. Because the region is fixed to
            ' CODE_REGION_BASE, a grant saved for the same technician under another region is not
            ' found.
            Return (From m In db.ModuleRegionalTechnicien
                    Where m.Code_module_regional = codeModule And m.Code_technicien = CODE_TECHNICIEN_BASE And m.Code_region = CODE_REGION_BASE
                    Select m).FirstOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A technician's grants; with technicienOnly, only those of the base region, the ones this
    ''' base saves for the technician.
    ''' </summary>
    Public Shared Function GetListeElementsByTechnicien(ByVal codeTechnicien As Integer, Optional ByVal technicienOnly As Boolean = False) As List(Of ModuleRegionalTechnicien)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' When technicienOnly is False, the term Not technicienOnly is true for every row, so
            ' the region test never applies. Example: technician 7 has grants in regions 1 and 2,
            ' and the base region is 1. The default call returns both rows, while technicienOnly =
            ' True returns only the region 1 row.
            Return (From m In db.ModuleRegionalTechnicien
                    Where m.Code_technicien = codeTechnicien And (Not technicienOnly OrElse m.Code_region = CODE_REGION_BASE)
                    Select m).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of ModuleRegionalTechnicien)
        End Try
    End Function

    ''' <summary>
    ''' Codes of the modules linked (ATELIER_MODULE_REGIONAL) to the applications of the given
    ''' presentations, as AtelierRepository does for the workshops.
    ''' </summary>
    Public Shared Function GetListeModulesByListePresentation(ByVal listePresentations As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' The available application codes are collected first, then each AtelierModuleRegional
            ' row is kept when its Code_application_jalvelio is among them. Distinct returns a
            ' module only once even when several of these applications link to it.
            Dim listeAppDispo = ApplicationJalvelioRepository.GetListeElementsByPresentation(listePresentations)
            Return (From m In db.GetTable(Of Evremex.DAO.AtelierModuleRegional)()
                    Where listeAppDispo.Contains(m.Code_application_jalvelio)
                    Select m.Code_module_regional).Distinct().ToList
        Catch ex As Exception
            ' An error in either step is logged and gives an empty list, the same result as when
            ' no module is linked.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return New List(Of Integer)
        End Try
    End Function
End Class
