Imports LansaTro.Evremex.Model

Public Class Patch80
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 80
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Correction de mixes"
    End Function

    ''' <summary>
    ''' Permet de valider la présence d'un mix
    ''' </summary>    
    Private Function ValiderMixPresent(listeModesEmploie As List(Of Evremex.DAO.EvremexModeEmploi), codeAtelier As Integer, codeBase As Integer, codeFormule As Integer) As Boolean
        ' Returns True when any row matches all three codes with a positive value. An empty list
        ' gives False.
        Dim bPresente As Boolean = False
        For Each Parametre As Evremex.DAO.EvremexModeEmploi In listeModesEmploie
            If Parametre.Code_atelier = codeAtelier And Parametre.Code_evremex_base = codeBase And Parametre.Code_evremex_formule = codeFormule Then
                ' Val returns 0 for non-numeric text, so such rows count as absent.
                If Val(Parametre.Valeur) > 0 Then
                    bPresente = True
                End If
            End If
        Next
        Return bPresente
    End Function
End Class
