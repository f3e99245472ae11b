' Gives callers the full lists of national and regional specifications, each taken straight from
' its repository after the method name is logged.
Imports LansaTro.BaseRepository
Public Class ChoixCDCModel
#Region "Member"

#End Region

#Region "CDCNational"
    ''' <summary>
    ''' No filtering or caching is done here.
    ''' </summary>
    Public Function ChargerListeCDCNational() As List(Of EvremexCDCNational)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return CDCNationalRepository.GetListeCDC()
    End Function

#End Region

#Region "CDCRegional"

    Public Function ChargerListeCDCRegional() As List(Of EvremexCDCRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return CDCRegionalRepository.GetListeCDC()
    End Function

#End Region
End Class
