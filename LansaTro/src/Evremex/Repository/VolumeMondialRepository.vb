' Builds volumes in memory, not from the database: even values 2 to 24, price zero, code equal to
' half the value.
Imports LansaTro.Evremex.Model
Imports System.Reflection

Namespace Evremex.Repository
    Public Class VolumeMondialRepository
        Implements IVolumeRepository

        Public Function GetListeVolumes() As System.Collections.Generic.List(Of Model.Volume) Implements IVolumeRepository.GetListeVolumes
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim result As New List(Of Volume)
            Dim ordreAffichage As Integer = 2
            For i = 1 To 12
                ' With i at most 12, this test holds on every pass, so twelve entries result; i =
                ' 5 gives Nom "10", Valeur 10, Code 5.
                If i * ordreAffichage <= 24 Then
                    result.Add(New Volume With {.Nom = (i * ordreAffichage).ToString, .Valeur = i * ordreAffichage, .Code = i, .Prix = 0})
                End If
            Next
            Return result
        End Function
        Public Function GetVolumeByValeur(ByVal nom As Integer) As Model.Volume Implements IVolumeRepository.GetVolumeByValeur
            Dim val As Integer = nom
            ' CInt rounds halves to even, so an odd value like 7 gives Code 4 (from 3.5), while 5
            ' gives 2.
            Dim result As New Volume With {.Code = CInt(val / 2), .Nom = nom.ToString, .Valeur = val, .Prix = 0}
            Return result
        End Function
    End Class
End Namespace
