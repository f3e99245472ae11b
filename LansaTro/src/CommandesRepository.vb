''' <summary>
''' Reads and updates application commands in the database through a LINQ data context.
''' RenvoieListeCommandeAAppliquer returns the commands in state 2 that match the
''' CODE_TECHNICIEN_BASE and CODE_REGION_BASE globals, and SauvegardeEtatCommande sets a given
''' command to state 3 with its execution time. Each call opens and disposes its own context, and
''' errors are logged, not thrown.
''' </summary>
Public Class CommandesRepository


    Friend Shared Function RenvoieListeCommandeAAppliquer() As List(Of CommandeAppli)

        Dim listeCommandes As List(Of CommandeAppli)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using ma_base As New Basesandeasy()
                ' ToList runs the query inside the Using block, before the context is disposed, so
                ' the caller gets loaded objects.
                listeCommandes = (From commande In ma_base.CommandeAppli _
                           Where commande.Code_user = CODE_TECHNICIEN_BASE _
                            And commande.Code_region_user = CODE_REGION_BASE _
                            And commande.Etat = 2 _
                                Select commande).ToList()
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' On any error the caller gets an empty list rather than Nothing, so it can iterate
            ' without checking.
            listeCommandes = New List(Of CommandeAppli)()
        End Try
        Return listeCommandes

    End Function

    Friend Shared Sub SauvegardeEtatCommande(commande As CommandeAppli)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using ma_base As New Basesandeasy()
                ' The match uses command code plus user and region, so the same command code under
                ' another user is left untouched.
                Dim commandeAppli = (From commandeExist In ma_base.CommandeAppli _
                                        Where commandeExist.Code_commande_appli = commande.Code_commande_appli _
                                        And commandeExist.Code_user = commande.Code_user _
                                        And commandeExist.Code_region_user = commande.Code_region_user).FirstOrDefault()

                ' When no row matches, nothing is written and no error is raised.
                If Not IsNothing(commandeAppli) Then
                    commandeAppli.Etat = 3
                    commandeAppli.Date_execution = DateTime.Now()
                    ma_base.SubmitChanges()
                End If
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

End Class
