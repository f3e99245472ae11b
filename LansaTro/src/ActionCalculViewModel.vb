''' <summary>
''' Gives access to calculation actions by forwarding every call unchanged to
''' ActionCalculRepository. GetListeActionCalculByProduction is the only member that catches errors:
''' it logs them and returns Nothing. Errors from the others reach their callers.
''' </summary>
Public Class ActionCalculViewModel

    ''' <summary>
    ''' Returns the repository's result as a non-generic IList, with no logging or error handling.
    ''' </summary>
    Public Shared ReadOnly Property GetListeElements() As System.Collections.IList
        Get
            Return ActionCalculRepository.GetListeElements
        End Get
    End Property

    Public Shared Function GetListeActionCalculByProduction(ByVal codeProduction As Integer) As List(Of ActionCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Permet de récupérer la liste des actions de calcul par production.
        Try
            'On appel le repository GetListeActionCalculByProduction
            Return ActionCalculRepository.GetListeActionCalculByProduction(codeProduction)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Nothing is returned on failure, so callers must check for it before using the list.
            Return Nothing
        End Try

    End Function

    Friend Shared Function GetListeElementsParProduction() As List(Of ActionCalculProduction)

        Return ActionCalculRepository.GetListeElementsParProduction
    End Function

    Friend Shared Function GetListeElementsByRegion(ByVal codeRegion As Integer) As List(Of ActionCalculRegion)
        Return ActionCalculRepository.GetListeElementsByRegion(codeRegion)
    End Function

    Friend Shared Function GetListeElementsByTechnicien(ByVal codeTechnicien As Integer, ByVal codeRegion As Integer) As List(Of ActionCalculTechnicien)
        Return ActionCalculRepository.GetListeElementsByTechnicien(codeTechnicien, codeRegion)
    End Function


    Friend Shared Function GetListeProductionsUtilise() As List(Of Production)
        Return ActionCalculRepository.GetListeProductionsUtilise
    End Function
End Class
