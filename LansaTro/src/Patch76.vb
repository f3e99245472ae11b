' Patch 76 copies each Evremex recipe's rows into EVREMEX_RECETTE_PARAMETRES as parameter records,
' but only when Icownic is False. After that, a forced national update check and a text data
' update run in every case. A failure on one recipe is logged and that recipe is skipped. A
' failure anywhere else is logged and returns False.
Imports LansaTro.Evremex.DAO

Public Class Patch76

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 76
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Transfert des recettes"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Using db As New Basesandeasy
                If GestionInterfaces.ApplicationJalveLio.Icownic = False Then
                    Dim listeRecettes As List(Of EvremexRecette) = EvremexRepository.GetListeElements
                    ' Parameter codes are numbered 1, 2, 3 in recipe list order. The counter moves
                    ' on even when a recipe fails, so failing on the second recipe gives codes 1
                    ' and 3.
                    Dim numRecetteParam As Integer = 1
                    For Each rec In listeRecettes
                        Try
                            ' Source rows are selected by the recipe's code, user and user region,
                            ' with the values placed directly into the SQL text.
                            Dim d As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes("select * from EVREMEX_RECETTE where code_evremex_recette = " & rec.Code_evremex_recette & " and code_user = " & rec.Code_user & " and code_region_user = " & rec.Code_region_user)

                            For Each dr In d
                                Dim vol As String = dr("volume").ToString
                                Dim codeEleveurVar = dr("code_eleveur")
                                Dim codeAtelierVar = dr("code_atelier")
                                ' Text values go into quoted SQL literals, so each single quote is
                                ' doubled; for example, l'eau is written as l''eau.
                                Dim commentaireVar As String = Replace(dr("commentaire").ToString, "'", "''")
                                Dim nom As String = Replace("EVREMEX " & rec.RenvoieNomMix, "'", "''")

                                ' A missing volume gives an empty string here and defaults to 2.
                                If vol = "" Then
                                    vol = "2"
                                End If
                                ' Every source row of a recipe is inserted with that recipe's
                                ' parameter code, affiche_produit 0 and the user status.
                                myBaseConnector.LanceRequete("insert into EVREMEX_RECETTE_PARAMETRES (code_evremex_recette_parametres, code_user, code_region_user, code_evremex_recette, volume, commentaire, code_eleveur, code_atelier, nom, affiche_produit, statut) values (" & numRecetteParam & "," & rec.Code_user & "," & rec.Code_region_user & "," & rec.Code_evremex_recette & "," & vol & ",'" & commentaireVar & "'," & codeEleveurVar & "," & codeAtelierVar & ",'" & nom & "',0," & Statut.Statut_Utilisateur & ")")
                            Next

                        Catch ex As Exception
                            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                        End Try

                        numRecetteParam += 1

                    Next
                End If

                ' These updates also run when the copy step is skipped.
                Dim m29_2 As New GestionMAJDonnees
                Dim l1 As New VerifierMAJNationaux
                l1.ForcerMaj()

                m29_2.VerifierMAJTxt()

                Return True
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try


    End Function
End Class
