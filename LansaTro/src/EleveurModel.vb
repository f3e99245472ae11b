''' <summary>
''' Fetches breeders from the repository, passing the inactif flag through unchanged.
''' </summary>
Public Class EleveurModel
    Private _eleveurEnCours As Eleveur
    Private _eleveurSource As Eleveur

    Public Function ChargerListeEleveurs(ByVal inactif As Boolean) As List(Of Eleveur)
        Return BaseRepository.EleveurRepository.GetListeElements(inactif)
    End Function
End Class
