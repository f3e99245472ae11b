' Numbered patch 80, which copies the three mix codes of each recipe's formula onto the recipe.
' The copy happens only when a usage-mode row for the current application matches the recipe's
' workshop, base and formula with a positive value. AppliquerPatch loads the usage modes once,
' then walks every recipe and checks each one with ValiderMixPresent. All changes are submitted
' together. Any exception is logged and reported as False.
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
    ''' Gives each recipe the mixes of its formula, when that formula has a usage rate for the
    ''' recipe's workshop and base.
    ''' </summary>
    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim codeApplication As Integer = GestionInterfaces.ApplicationJalveLio.Code_application
            ' Usage modes are filtered to the current application and loaded into memory once, so
            ' ValiderMixPresent scans a list instead of querying per recipe.
            Dim listeModes = (From m In db.EvremexModeEmploi Where m.Code_application_jalvelio = codeApplication).ToList
            For Each recette In db.EvremexRecette.ToList
                Dim formule = (From f In db.EvremexFormule Where f.Code_evremex_formule = recette.Code_evremex_formule).FirstOrDefault
                ' A recipe whose formula code matches no formula keeps its current mix codes.
                If Not IsNothing(formule) AndAlso ValiderMixPresent(listeModes, recette.Code_atelier, recette.Code_evremex_base, formule.Code_evremex_formule) Then
                    recette.Code_evremex_mix_1 = formule.Code_evremex_mix_1
                    recette.Code_evremex_mix_2 = formule.Code_evremex_mix_2
                    recette.Code_evremex_mix_3 = formule.Code_evremex_mix_3
                End If
            Next
            ' One SubmitChanges saves every modified recipe. An exception before or during it is
            ' logged and gives False.
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permet de valider la présence d'un mix
    ''' </summary>    
    Private Function ValiderMixPresent(listeModesEmploie As List(Of Evremex.DAO.EvremexModeEmploi), codeAtelier As Integer, codeBase As Integer, codeFormule As Integer) As Boolean
        Dim bPresente As Boolean = False
        For Each Parametre As Evremex.DAO.EvremexModeEmploi In listeModesEmploie
            ' All three codes must match. The loop scans the whole list, and a single matching row
            ' with a positive value is enough.
            If Parametre.Code_atelier = codeAtelier And Parametre.Code_evremex_base = codeBase And Parametre.Code_evremex_formule = codeFormule Then
                ' Val reads the leading number of the text, so "2.5" counts as 2.5 and non-numeric
                ' text counts as 0, which does not mark the mix as present.
                If Val(Parametre.Valeur) > 0 Then
                    bPresente = True
                End If
            End If
        Next
        Return bPresente
    End Function
End Class
