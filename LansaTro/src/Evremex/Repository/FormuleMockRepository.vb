Namespace Evremex.Repository
    ''' <summary>
    ''' GetListMixes is the only member here that returns data.
    ''' </summary>
    Public Class FormuleMockRepository
        Implements iFormuleRepository

        ''' <summary>
        ''' ChargerListeFormules and the other loaders here raise NotImplementedException instead of
        ''' returning an empty list, so any code path that uses them with MockRepository stops with
        ''' that exception.
        ''' </summary>
        Public Function ChargerListeFormules() As System.Collections.Generic.List(Of Model.Formule) Implements iFormuleRepository.ChargerListeFormules
            Throw New NotImplementedException
        End Function

        Public Function ChargerListeModesEmploi() As System.Collections.Generic.List(Of Model.ModeEmploi) Implements iFormuleRepository.ChargerListeModesEmploi
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' The two save methods never return True or False, so callers get the exception rather
        ''' than a failed-save result.
        ''' </summary>
        Public Function EnregistrerModesEmploie(listeLignesFichier As System.Collections.Generic.List(Of EvremexLigne)) As Boolean Implements iFormuleRepository.EnregistrerModesEmploie
            Throw New NotImplementedException
        End Function

        Public Function EnregistreListeProduits(listeLignesFichier As System.Collections.Generic.List(Of EvremexLigne), listeFormulesAAjouter As System.Collections.Generic.List(Of Model.Formule)) As Boolean Implements iFormuleRepository.EnregistreListeProduits
            Throw New NotImplementedException
        End Function

        Public Function GetListeFormules(base As Model.Base, atelier As Atelier) As System.Collections.Generic.List(Of Model.Formule) Implements iFormuleRepository.GetListeFormules
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' GetMixByCode does not search GetListMixes, so a lookup raises even for codes 1 to 6,
        ''' which GetListMixes does return.
        ''' </summary>
        Public Function GetMixByCode(codeMix As Integer?) As Model.Mix Implements iFormuleRepository.GetMixByCode
            Throw New NotImplementedException
        End Function


        ''' <summary>
        ''' Six fixed mixes, codes 1 to 6, named Mix1 to Mix6. A new list is built on every call, so
        ''' changing it does not affect later calls.
        ''' </summary>
        Public Function GetListMixes() As System.Collections.Generic.List(Of Model.Mix) Implements iFormuleRepository.GetListMixes
            Dim listeMixes As New List(Of Model.Mix)
            ' Only Code and Nom are set, so every other Mix property keeps its default value.
            listeMixes.Add(New Model.Mix With {.Code = 1, .Nom = "Mix1"})
            listeMixes.Add(New Model.Mix With {.Code = 2, .Nom = "Mix2"})
            listeMixes.Add(New Model.Mix With {.Code = 3, .Nom = "Mix3"})
            listeMixes.Add(New Model.Mix With {.Code = 4, .Nom = "Mix4"})
            listeMixes.Add(New Model.Mix With {.Code = 5, .Nom = "Mix5"})
            listeMixes.Add(New Model.Mix With {.Code = 6, .Nom = "Mix6"})

            ' Entries are added in code order, so a caller that takes the first item gets code 1,
            ' Mix1.
            Return listeMixes
        End Function
        ''' <summary>
        ''' IsMixSupprimable gives no answer even for the six mixes above, so a delete check on any
        ''' of them raises.
        ''' </summary>
        Public Function IsMixSupprimable(codMix As Integer) As Boolean Implements LansaTro.Evremex.Repository.iFormuleRepository.IsMixSupprimable
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' GetFormule and GetListMixesFormule raise for every codeBase and codeFormule pair.
        ''' </summary>
        Public Function GetFormule(codeBase As Integer, codeFormule As Integer) As Model.Formule Implements iFormuleRepository.GetFormule
            Throw New NotImplementedException()
        End Function

        Public Function GetListMixesFormule(codeBase As Integer, codeFormule As Integer) As System.Collections.Generic.List(Of Model.Mix) Implements iFormuleRepository.GetListMixesFormule
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' RenvoieListeImage raises rather than returning an empty image list.
        ''' </summary>
        Public Function RenvoieListeImage() As System.Collections.Generic.List(Of String) Implements iFormuleRepository.RenvoieListeImage
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' GetModeEmploi raises too. MineralRationHelper reads ModeEmploi from the formula of the
        ''' mix, not through this repository.
        ''' </summary>
        Public Function GetModeEmploi(code_atelier As Integer, code_evremex_base As Integer, codeFormule As Integer) As Model.ModeEmploi Implements iFormuleRepository.GetModeEmploi
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Delete checks on presentations raise, as do the mix checks above.
        ''' </summary>
        Public Function IsPresentationSupprimable(code_evremex_presentation_regional As Integer) As Boolean Implements iFormuleRepository.IsPresentationSupprimable
            Throw New NotImplementedException()

        End Function
    End Class
End Namespace
