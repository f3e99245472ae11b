' Reads and writes the rows that make up one ration calculation through a LINQ to SQL data
' context, one table per method. Every read selects the rows whose Code_calcul, Code_user and
' Code_region_user match the CodeElement, CodeUser and CodeRegion of an IdUser, so a calcul and
' all its detail tables share that three-part key. Each method opens its own RationsDbContext and
' logs its own name on entry. Any exception becomes a logged error plus a fallback value: Nothing
' or an empty list for reads, False for inserts. ValiderNomCalcul calls GetCalculByNom in a loop
' until it finds a name not yet used by the same user and region.
Imports LansaTro.Rations.Database

Namespace Rations.Repository
    ''' <summary>
    ''' The class has no fields, so instances share nothing and each call stands alone. Every method
    ''' builds and disposes its own RationsDbContext, so no change tracking or transaction spans two
    ''' calls.
    ''' </summary>
    Public Class RationRepository

#Region "GET"

        ''' <summary>
        ''' SingleOrDefault gives Nothing for zero matching rows and throws when two or more rows
        ''' share the key. That throw is caught below, so the caller again gets Nothing, the same
        ''' result as for a missing calcul.
        ''' </summary>
        Public Function GetCalculByID(ByVal id As IdUser) As Rations.Database.Calcul
            ' Each method starts by passing its own MethodInfo to Logger.EcritFunctionName, so the
            ' log shows every repository call that ran, including ones that then succeed without
            ' further output.
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As Rations.Database.Calcul
            Try
                ' A fresh context per call means entities tracked here are not seen by any other
                ' call. The Using block disposes it on every exit path, including the Return
                ' inside it.
                Using context As New Rations.Database.RationsDbContext
                    ' The calcul is identified by three columns together: Code_calcul against
                    ' id.CodeElement, Code_user against id.CodeUser and Code_region_user against
                    ' id.CodeRegion. Two rows with the same Code_calcul but a different user or
                    ' region are different calculs.
                    retour = (From source
                        In context.Calcul
                                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                                  Select source).SingleOrDefault
                    ' The entity leaves a context that is disposed as the Using block ends, so
                    ' later changes to it cannot be submitted through this context; any write has
                    ' to go through another one.
                    Return retour
                End Using
            Catch ex As Exception
                ' The exception is logged and not rethrown, so control falls through to Return
                ' Nothing.
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            ' Reached only after a failure, so a caller cannot tell a database error from an
            ' absent calcul by the result alone.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every CalculCritere row of the calcul. There is no Order By, so the list keeps
        ''' whatever order the database returns. AjouterCriteres writes to the same table.
        ''' </summary>
        Friend Function GetCriteres(ByVal id As IdUser) As List(Of Database.CalculCritere)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of Database.CalculCritere)
            Try
                Using context As New Rations.Database.RationsDbContext
                    ' ToList runs the query here, while the context is still open. Returning the
                    ' bare query would defer execution until after Dispose, and enumerating it
                    ' then would fail.
                    retour = (From source
                        In context.CalculCritere
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            ' On failure an empty list comes back instead of Nothing. Callers may loop over the
            ' result without a null check, but an error looks the same as a calcul with no
            ' criteria.
            Return New List(Of Database.CalculCritere)
        End Function

        ''' <summary>
        ''' Uses the same three-part key and empty-list fallback as GetCriteres, on the
        ''' CalculCritereElevage table. AjouterCriteresElevage is its write counterpart.
        ''' </summary>
        Friend Function GetCriteresElevage(ByVal id As IdUser) As List(Of Database.CalculCritereElevage)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of Database.CalculCritereElevage)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.CalculCritereElevage
                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of Database.CalculCritereElevage)
        End Function

        ''' <summary>
        ''' Reads the CalculCritereEconomique rows of the calcul. AjouterCriteresEconomiques inserts
        ''' into the same table.
        ''' </summary>
        Friend Function GetCriteresEconomiques(ByVal id As IdUser) As List(Of Database.CalculCritereEconomique)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of Database.CalculCritereEconomique)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.CalculCritereEconomique
                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of Database.CalculCritereEconomique)
        End Function

        ''' <summary>
        ''' The parameter is named idRation but is the same IdUser key used by the other reads.
        ''' CodeElement is compared to Code_calcul here too.
        ''' </summary>
        Friend Function GetActionsCalcul(ByVal idRation As IdUser) As List(Of CalculActionCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of CalculActionCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.CalculActionCalcul
                  Where source.Code_calcul = idRation.CodeElement And source.Code_user = idRation.CodeUser And source.Code_region_user = idRation.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of CalculActionCalcul)
        End Function

        ''' <summary>
        ''' Returns the CalculApportBesoin rows of the calcul in database order. AjouterApportBesoin
        ''' writes them.
        ''' </summary>
        Friend Function GetApportsBesoins(ByVal id As IdUser) As List(Of CalculApportBesoin)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of CalculApportBesoin)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.CalculApportBesoin
                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of CalculApportBesoin)
        End Function

        ''' <summary>
        ''' Reads the IndicateurCalcul rows of the calcul. An empty list means either that none are
        ''' stored or that a failure was logged.
        ''' </summary>
        Friend Function GetIndicateur(ByVal id As IdUser) As List(Of IndicateurCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of IndicateurCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.IndicateurCalcul
                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of IndicateurCalcul)
        End Function

        ''' <summary>
        ''' Declared as Database.CalculLigneIndicateurEconomique, while the fallback below names
        ''' CalculLigneIndicateurEconomique without the prefix. Both resolve to the same type
        ''' through the Imports at the top.
        ''' </summary>
        Friend Function GetIndicateurEconomique(ByVal id As IdUser) As List(Of Database.CalculLigneIndicateurEconomique)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of Database.CalculLigneIndicateurEconomique)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.CalculLigneIndicateurEconomique
                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of CalculLigneIndicateurEconomique)
        End Function

        ''' <summary>
        ''' Returns one object, not a list. FirstOrDefault does not throw when several rows match,
        ''' unlike SingleOrDefault in GetCalculByID. With no Order By, which of those rows comes
        ''' back is not fixed.
        ''' </summary>
        Friend Function GetEffetEnvironnement(ByVal id As IdUser) As Rations.Database.EffetEnvironnementCalcul
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As Rations.Database.EffetEnvironnementCalcul
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.EffetEnvironnementCalcul
                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).FirstOrDefault
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            ' AjouterEffetEnvironnement treats Nothing as nothing to store and reports success, so
            ' a Nothing from this method can be passed straight back to it.
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads the NiveauCIRobotCalcul rows of the calcul. AjouterNiveauCI is the matching
        ''' insert.
        ''' </summary>
        Friend Function GetNiveauCI(ByVal id As IdUser) As List(Of NiveauCIRobotCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of NiveauCIRobotCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.NiveauCIRobotCalcul
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of NiveauCIRobotCalcul)
        End Function

#Region "Produit"
        ''' <summary>
        ''' The products of a calcul come from two tables, read by separate calls and contexts. This
        ''' method and GetListeInfoProduits share the key filter but do no join, so pairing a
        ''' ProduitCalcul with its ProduitCalculInfo is left to the caller.
        ''' </summary>
        Friend Function GetListeProduits(ByVal id As IdUser) As List(Of ProduitCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of ProduitCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.ProduitCalcul
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of ProduitCalcul)
        End Function

        ''' <summary>
        ''' Reads the ProduitCalculInfo rows that AjouterProduitInfo writes, with the same
        ''' three-part key as GetListeProduits.
        ''' </summary>
        Friend Function GetListeInfoProduits(ByVal id As IdUser) As List(Of ProduitCalculInfo)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of ProduitCalculInfo)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.ProduitCalculInfo
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of ProduitCalculInfo)
        End Function
#End Region

        ''' <summary>
        ''' Reads the CalculPeriodeEngraissement rows of the calcul. AjouterPeriodeEngraissement is
        ''' its counterpart.
        ''' </summary>
        Friend Function GetPeriodeEngraissement(ByVal id As IdUser) As List(Of CalculPeriodeEngraissement)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of CalculPeriodeEngraissement)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.CalculPeriodeEngraissement
                  Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of CalculPeriodeEngraissement)
        End Function

        ''' <summary>
        ''' Returns a list, so every CommentaireCalcul row stored under the key is handed back, not
        ''' just one.
        ''' </summary>
        Friend Function GetCommentaire(ByVal id As IdUser) As List(Of CommentaireCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of CommentaireCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.CommentaireCalcul
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of CommentaireCalcul)
        End Function

        ''' <summary>
        ''' Reads the NutrimentCalcul rows of the calcul. The per-product values are in a separate
        ''' table read by GetNutrimentProduit.
        ''' </summary>
        Friend Function GetNutrimentCalcul(ByVal id As IdUser) As List(Of NutrimentCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of NutrimentCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.NutrimentCalcul
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of NutrimentCalcul)
        End Function

        ''' <summary>
        ''' Reads the NutrimentProduitCalcul rows of the calcul with the same three-part key.
        ''' </summary>
        Friend Function GetNutrimentProduit(ByVal id As IdUser) As List(Of NutrimentProduitCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of NutrimentProduitCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.NutrimentProduitCalcul
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of NutrimentProduitCalcul)
        End Function

        ''' <summary>
        ''' Reads the QuantiteCalcul rows of the calcul. AjouterQuantiteCalcul inserts into the same
        ''' table.
        ''' </summary>
        Friend Function GetQuantiteCalcul(ByVal id As IdUser) As List(Of QuantiteCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As List(Of QuantiteCalcul)
            Try
                Using context As New Rations.Database.RationsDbContext
                    retour = (From source
                        In context.QuantiteCalcul
                              Where source.Code_calcul = id.CodeElement And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                              Select source).ToList
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return New List(Of QuantiteCalcul)
        End Function
#End Region

#Region "INSERT"

        ''' <summary>
        ''' Inserts the header Calcul row. Each Ajouter method commits through its own context, so
        ''' storing a calcul with its detail rows takes several calls. A False from one of them does
        ''' not undo rows already written by earlier ones.
        ''' </summary>
        Friend Function AjouterRation(ByVal calcul As Calcul) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    ' InsertOnSubmit only queues the entity in the context. Nothing reaches the
                    ' database until SubmitChanges on the next line.
                    context.Calcul.InsertOnSubmit(calcul)
                    context.SubmitChanges()
                    ' True is returned only once SubmitChanges has completed without throwing.
                    Return True
                End Using
            Catch ex As Exception
                ' Any exception from queueing or submitting is logged and turned into False. The
                ' caller gets no exception detail.
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' All entries of the list are queued and then sent by one SubmitChanges call. An empty
        ''' list queues nothing and still returns True.
        ''' </summary>
        Friend Function AjouterActionsCalcul(ByVal actionsCalcul As List(Of CalculActionCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    ' InsertAllOnSubmit queues every element. If SubmitChanges fails, the whole
                    ' list reports False, with no sign of which element caused it.
                    context.CalculActionCalcul.InsertAllOnSubmit(actionsCalcul)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' This method sets none of the key columns itself. Rows are read back by GetApportsBesoins
        ''' only if the caller filled in Code_calcul, Code_user and Code_region_user to match the
        ''' IdUser given there.
        ''' </summary>
        Friend Function AjouterApportBesoin(ByVal apportBesoin As List(Of CalculApportBesoin)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.CalculApportBesoin.InsertAllOnSubmit(apportBesoin)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts the list of CommentaireCalcul entities with one SubmitChanges call. Empty input
        ''' gives True with nothing written.
        ''' </summary>
        Friend Function AjouterCommentaire(ByVal commentaire As List(Of CommentaireCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.CommentaireCalcul.InsertAllOnSubmit(commentaire)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Takes a single entity, matching GetEffetEnvironnement, which returns one object or
        ''' Nothing.
        ''' </summary>
        Friend Function AjouterEffetEnvironnement(ByVal effetEnvironnement As EffetEnvironnementCalcul) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' Nothing is accepted as success without opening a context, so the caller need not
                ' test for Nothing before calling.
                If IsNothing(effetEnvironnement) Then
                    Return True
                End If
                Using context As New Rations.Database.RationsDbContext
                    context.EffetEnvironnementCalcul.InsertOnSubmit(effetEnvironnement)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts NiveauCIRobotCalcul rows in one submit. These rows pair with GetNiveauCI.
        ''' </summary>
        Friend Function AjouterNiveauCI(ByVal niveauCI As List(Of NiveauCIRobotCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.NiveauCIRobotCalcul.InsertAllOnSubmit(niveauCI)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts NutrimentCalcul rows in one submit, read back by GetNutrimentCalcul.
        ''' </summary>
        Friend Function AjouterNutrimentCalcul(ByVal nutrimentCalcul As List(Of NutrimentCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.NutrimentCalcul.InsertAllOnSubmit(nutrimentCalcul)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts NutrimentProduitCalcul rows, the per-product counterpart read by
        ''' GetNutrimentProduit.
        ''' </summary>
        Friend Function AjouterNutrimentProduit(ByVal nutrimentProduit As List(Of NutrimentProduitCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.NutrimentProduitCalcul.InsertAllOnSubmit(nutrimentProduit)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts CalculPeriodeEngraissement rows in one submit.
        ''' </summary>
        Friend Function AjouterPeriodeEngraissement(ByVal periodeEngraissement As List(Of CalculPeriodeEngraissement)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.CalculPeriodeEngraissement.InsertAllOnSubmit(periodeEngraissement)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts ProduitCalcul rows. ProduitCalculInfo goes through AjouterProduitInfo in a
        ''' separate submit, so one set can be stored while the other fails.
        ''' </summary>
        Friend Function AjouterProduit(ByVal produit As List(Of ProduitCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.ProduitCalcul.InsertAllOnSubmit(produit)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts ProduitCalculInfo rows in their own context and submit.
        ''' </summary>
        Friend Function AjouterProduitInfo(ByVal produitInfo As List(Of ProduitCalculInfo)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.ProduitCalculInfo.InsertAllOnSubmit(produitInfo)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts IndicateurCalcul rows, read back by GetIndicateur.
        ''' </summary>
        Friend Function AjouterIndicateur(ByVal indicateur As List(Of IndicateurCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.IndicateurCalcul.InsertAllOnSubmit(indicateur)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts CalculLigneIndicateurEconomique rows, read back by GetIndicateurEconomique.
        ''' </summary>
        Friend Function AjouterIndicateurEconomique(ByVal indicateurEconomique As List(Of CalculLigneIndicateurEconomique)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.CalculLigneIndicateurEconomique.InsertAllOnSubmit(indicateurEconomique)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts CalculCritere rows, read back by GetCriteres.
        ''' </summary>
        Friend Function AjouterCriteres(ByVal criteres As List(Of Database.CalculCritere)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.CalculCritere.InsertAllOnSubmit(criteres)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts CalculCritereEconomique rows, read back by GetCriteresEconomiques.
        ''' </summary>
        Friend Function AjouterCriteresEconomiques(ByVal criteresEconomiques As List(Of Database.CalculCritereEconomique)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.CalculCritereEconomique.InsertAllOnSubmit(criteresEconomiques)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts CalculCritereElevage rows, read back by GetCriteresElevage.
        ''' </summary>
        Friend Function AjouterCriteresElevage(ByVal criteresElevage As List(Of Database.CalculCritereElevage)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.CalculCritereElevage.InsertAllOnSubmit(criteresElevage)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts QuantiteCalcul rows with one SubmitChanges call; an empty list gives True.
        ''' </summary>
        Friend Function AjouterQuantiteCalcul(ByVal quantiteCalcul As List(Of Database.QuantiteCalcul)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Using context As New Rations.Database.RationsDbContext
                    context.QuantiteCalcul.InsertAllOnSubmit(quantiteCalcul)
                    context.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return False
        End Function

#End Region

        ''' <summary>
        ''' Returns nom when no calcul of the same user and region already has it. Otherwise it
        ''' returns the first free name built from the first 47 characters of nom, an underscore and
        ''' a counter starting at 1.
        ''' </summary>
        Friend Function ValiderNomCalcul(ByVal nom As String, ByVal idUser As IdUser) As String
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' stop_ flips to True on the first candidate that no calcul of this user and
                ' region uses. retour starts as nom, so an unused name is returned untouched.
                Dim stop_ = False
                Dim retour = nom
                Dim i = 0
                Do While Not stop_
                    ' The loop ends on the first Nothing from the lookup. GetCalculByNom also
                    ' returns Nothing when its query throws, so such a candidate is accepted as
                    ' free.
                    If IsNothing(GetCalculByNom(retour, idUser)) Then
                        stop_ = True
                    Else
                        ' The counter grows by one per clash, and each value costs one more
                        ' database query with a new context.
                        i = i + 1
                        ' The suffix is always added to the original nom, not to the last
                        ' candidate, so a taken "Ration_1" leads to "Ration_2" and not
                        ' "Ration_1_1". Cutting to 47 characters keeps candidates at 49 characters
                        ' for counters 1 to 9 and 50 for 10 to 99. Example: with "Ration" and
                        ' "Ration_1" taken and "Ration_2" free, three lookups run and "Ration_2"
                        ' is returned.
                        retour = Left(nom, 47) + "_" + CStr(i)
                    End If
                Loop
                ' On a normal exit, retour is the candidate for which the lookup returned Nothing.
                Return retour
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            ' Reached only when the loop throws. nom comes back unchanged, whether or not it is
            ' already taken.
            Return nom
        End Function

        ''' <summary>
        ''' Matches on Nom, Code_user and Code_region_user but not Code_calcul. Names are therefore
        ''' checked across all calculs of a user in a region, and passing a calcul's own current
        ''' name counts as a clash.
        ''' </summary>
        Public Function GetCalculByNom(ByVal nom As String, ByVal id As IdUser) As Rations.Database.Calcul
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Dim retour As Rations.Database.Calcul
            Try
                Using context As New Rations.Database.RationsDbContext
                    ' FirstOrDefault gives Nothing when no row matches and one of them when several
                    ' do. A throw is logged below and Nothing is returned, the same result as
                    ' for a free name.
                    retour = (From source
                        In context.Calcul
                                  Where source.Nom = nom And source.Code_user = id.CodeUser And source.Code_region_user = id.CodeRegion
                                  Select source).FirstOrDefault
                    Return retour
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
