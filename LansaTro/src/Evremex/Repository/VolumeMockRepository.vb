' Serves volumes computed in memory rather than read from storage, all priced at zero.
Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
    Public Class VolumeMockRepository
        Implements IVolumeRepository

        Public Function GetListeVolumes() As List(Of Volume) Implements IVolumeRepository.GetListeVolumes
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Dim result As New List(Of Volume)
            Dim premiereValeur = 2
            ' Every one of the twelve steps passes the test, since 12 × 2 = 24, giving values 2, 4
            ' … 24 with codes 1 to 12.
            For i = 1 To 12
                If i * premiereValeur <= 24 Then
                    result.Add(New Volume With {.Nom = (i * premiereValeur).ToString(), .Valeur = (i * premiereValeur), .Code = i, .Prix = 0.0F})
                End If
            Next
            Return result
        End Function

        Public Function GetVolumeByValeur(nom As Integer) As Volume Implements IVolumeRepository.GetVolumeByValeur
            Dim premiereValeur = 2
            ' The code is half the value, so 10 gives 5 as in the list; CInt rounds halves to
            ' even, so 5 gives 2 and 7 gives 4.
            Return New Volume With {.Code = CInt(nom / premiereValeur), .Nom = nom.ToString(), .Valeur = nom, .Prix = 0.0F}
        End Function
    End Class
End Namespace
