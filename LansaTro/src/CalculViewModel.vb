''' <summary>
''' Decides whether a calculation may be deleted, deletes it together with the calculations it links
''' to through Code_calcul_fin and Code_calcul_prec, and archives a calculation. SupprimerCalcul
''' first asks CalculSupprimable, which refuses when CalculITK or Epuisette rows point at the
''' calculation or at its end calculation. It then writes pending data-context changes, recurses
''' into the linked calculations, and finally removes the child rows with direct SQL before the
''' Calcul row itself. The shared calculsEnSuppression set, filled and emptied around each
''' recursion, keeps calculations that point at one another from recursing forever. ArchiverCalcul
''' instead updates the entity and saves it through the data context.
''' </summary>
Public Class CalculViewModel

    ' Codes of the calculations whose linked calculations are being removed in the current call chain.
    Private Shared calculsEnSuppression As New HashSet(Of Integer)


#Region "Suppression"

    ''' <summary>
    ''' Returns False as soon as a CalculITK or Epuisette row with the same code, user and region
    ''' refers to the calculation. A calculation that cannot be loaded passes once these two counts
    ''' are zero.
    ''' </summary>
    Public Shared Function CalculSupprimable(ByVal codeCalcul As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As Boolean

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())


        If db.CalculITK.Count(Function(qte) qte.Code_calcul = codeCalcul And qte.Code_user = codeUser And qte.Code_region_user = codeRegionUser) > 0 Then
            Return False
        End If

        If db.Epuisette.Count(Function(qte) qte.Code_calcul = codeCalcul And qte.Code_user = codeUser And qte.Code_region_user = codeRegionUser) > 0 Then
            Return False
        End If

        Dim calculTemp As Calcul = CalculRepository.GetElementByCode(codeCalcul, codeUser, codeRegionUser)
        If Not IsNothing(calculTemp) Then
            ' Code_calcul_fin is nullable, and zero converts to False, so only a non-null, nonzero
            ' end code leads to the second pair of counts. The previous calculation
            ' (Code_calcul_prec) is not checked here.
            If Not IsNothing(calculTemp.Code_calcul_fin) AndAlso calculTemp.Code_calcul_fin Then

                If db.CalculITK.Count(Function(qte) qte.Code_calcul = calculTemp.Code_calcul_fin And qte.Code_user = codeUser And qte.Code_region_user = codeRegionUser) > 0 Then
                    Return False
                End If

                If db.Epuisette.Count(Function(qte) qte.Code_calcul = calculTemp.Code_calcul_fin And qte.Code_user = codeUser And qte.Code_region_user = codeRegionUser) > 0 Then
                    Return False
                End If
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns True when the calculation is removed or cannot be found. Returns False when it is
    ''' not deletable, when removing its CDC rows fails or when a SQL statement throws. The results
    ''' of the recursive deletions of linked calculations are not used.
    ''' </summary>
    Public Shared Function SupprimerCalcul(ByVal codeCalcul As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As Boolean
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        If CalculSupprimable(codeCalcul, codeUser, codeRegionUser) Then

            Try
                ' Pending data-context changes are written before the direct SQL deletes. If
                ' writing them fails, pending inserts, deletes and updates are dropped and the
                ' base is reopened, and deletion still carries on.
                db.SubmitChanges()
            Catch e As Exception
                GestionBase.DiscardInsertsAndDeletes()
                GestionBase.DiscardUpdates()
                GestionBase.OpenBaseSandifeed(False)
            End Try

            Dim calculTemp As Calcul = CalculRepository.GetElementByCode(codeCalcul, codeUser, codeRegionUser)

            ' A calculation that is not found counts as already deleted.
            If IsNothing(calculTemp) Then
                Return True
            End If


            ' Example: deleting 5, whose end calculation is 7, while 7's previous calculation is
            ' 5. The set holds {5}, and the call for 7 adds 7 and skips 5 because 5 is in the set.
            ' It then deletes 7's rows and leaves {5}, after which 5's rows are deleted. Finally
            ' keeps a code from staying in the set after an exception.
            calculsEnSuppression.Add(codeCalcul)
            Try
                If Not IsNothing(calculTemp.Code_calcul_fin) AndAlso calculTemp.Code_calcul_fin Then
                    ' The self-reference test and the set check keep the recursion from
                    ' re-entering a calculation already on the current call chain.
                    If calculTemp.Code_calcul <> calculTemp.Code_calcul_fin AndAlso Not calculsEnSuppression.Contains(CInt(calculTemp.Code_calcul_fin)) Then

                        ' The linked calculation goes through the full check. One still used by
                        ' CalculITK or Epuisette therefore stays in place while this one is
                        ' deleted.
                        SupprimerCalcul(calculTemp.Code_calcul_fin, codeUser, codeRegionUser)

                    End If
                End If

                If Not IsNothing(calculTemp.Code_calcul_prec) AndAlso calculTemp.Code_calcul_prec Then
                    If calculTemp.Code_calcul <> calculTemp.Code_calcul_prec AndAlso Not calculsEnSuppression.Contains(CInt(calculTemp.Code_calcul_prec)) Then

                        SupprimerCalcul(calculTemp.Code_calcul_prec, codeUser, codeRegionUser)

                    End If
                End If
            Finally
                calculsEnSuppression.Remove(codeCalcul)
            End Try


            Try

                ' Child rows keyed by the same code, user and region are deleted before the Calcul
                ' row, one statement per table, with the three integers concatenated into each
                ' statement.
                myBaseConnector.LanceRequete("Delete from Calcul_carte where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_contrainte where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_action_calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_critere where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_critere_economique where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_critere_elevage where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Effet_environnement_calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Produit_calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Produit_calcul_info where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Niveau_CI_robot_calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Nutriment_produit_calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Indicateur_calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_Ligne_Indicateur_Economique where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_Apport_Besoin where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Quantite_Calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Nutriment_Calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Calcul_periode_engraissement where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                myBaseConnector.LanceRequete("Delete from Commentaire_calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)
                ' CDC rows are removed through their own repository, still before the Calcul row,
                ' which stays when they could not be removed.
                If Not BaseRepository.CDCCalculRepository.SupprimerCDCSQL(codeCalcul, codeUser, codeRegionUser) Then Return False
                ' Reached only after the CDC rows are gone, so the Calcul row is the last thing
                ' removed.
                myBaseConnector.LanceRequete("Delete from Calcul where Code_calcul = " & codeCalcul & " And Code_user = " & codeUser & " And Code_region_user = " & codeRegionUser)

                Return True

            Catch ex As Exception
                ' Any exception from the deletions is logged and reported as False rather than
                ' thrown.
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
                Return False
            End Try

        End If

        ' Reached when CalculSupprimable refuses, in which case nothing is written or deleted.
        Return False

    End Function

#End Region


#Region "Archivage"
    ''' <summary>
    ''' Marks the calculation archived with the current local time and the Archivé status, then
    ''' saves through the data context. A failing save is logged, not thrown, and the entity keeps
    ''' the new values in memory.
    ''' </summary>
    Public Shared Sub ArchiverCalcul(ByVal calculAArchiver As Calcul)
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        Try
            calculAArchiver.Date_archivage = DateTime.Now
            calculAArchiver.Archive = True
            calculAArchiver.Statut = Enumerations.StatutCalcul.Archivé
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
#End Region
End Class
