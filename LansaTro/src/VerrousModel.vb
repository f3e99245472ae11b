''' <summary>
''' Gathers the ITK and Epuisette records linked to a list of calculations. Each ITK is cloned and
''' given its own copy of its calculation. Each Epuisette is changed in place and points at the same
''' Calcul object that was passed in.
''' </summary>
Public Class VerrousModel

    Public Function RenvoieListeITK(ByVal ration As List(Of Calcul)) As List(Of ITK)
        Dim listeITK As New List(Of ITK)
        For Each calculConcerne In ration
            Dim calculDesInitiatiohn As Calcul = calculConcerne
            Dim listeITKLocale As List(Of ITK) = BaseRepository.ITKRepository.GetListeITKByCalculUtilise(calculDesInitiatiohn)
            For Each elementITK In listeITKLocale
                Dim itkCloné As ITK = elementITK.Clone()
                itkCloné.CalculX = FunctionsApplication.CloneObjet(calculDesInitiatiohn)
                listeITK.Add(itkCloné)
            Next
        Next
        Return listeITK
    End Function

    Public Function RenvoieListeEpuisettes(ByVal ration As List(Of Calcul)) As List(Of Epuisette)
        Dim listeEpuisettes As New List(Of Epuisette)
        For Each calculConcerne In ration
            Dim listeEpu As List(Of Epuisette) = BaseRepository.EpuisetteRepository.GetListeEpuisettesByCalculUtilise(calculConcerne)
            For Each unElement In listeEpu
                unElement.CalculX = calculConcerne
            Next
            ' The first non-empty repository list becomes the result object itself, and later
            ' lists are appended to it.
            If IsNothing(listeEpuisettes) OrElse listeEpuisettes.Count = 0 Then
                listeEpuisettes = listeEpu
            Else
                listeEpuisettes.AddRange(listeEpu)
            End If
        Next
        Return listeEpuisettes
    End Function


End Class
