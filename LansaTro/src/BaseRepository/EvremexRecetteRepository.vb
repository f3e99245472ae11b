Namespace BaseRepository
''' <summary>
''' Mineral mix recipes of the technician, as far as breeders are concerned.
''' </summary>
Public Class EvremexRecetteRepository

    ''' <summary>
    ''' True when a mineral mix of the technician is set on this breeder, like
    ''' ProduitRepository.IsEleveurUtilise for products. A query error reaches the caller.
    ''' </summary>
    Public Shared Function IsEleveurUtilise(codeEleveur As Integer, codeUser As Integer, codeRegionUser As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return db.EvremexRecetteParametres.Any(Function(source) source.Code_eleveur = codeEleveur AndAlso source.Code_user = codeUser AndAlso source.Code_region_user = codeRegionUser)
    End Function

End Class
End Namespace
