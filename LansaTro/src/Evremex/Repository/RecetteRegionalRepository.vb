' Reads and writes the regional mineral recipes (Evremex) kept for the base technician user and
' region, and converts them to model objects. A recipe spans one EvremexRecetteRegional row (base,
' packaging, formula and presentation codes), its EvremexRecetteRegionalMix link rows, one
' EvremexRecetteParametres row (breeder, atelier, name, price) pointing back to the regional row,
' and nutriment rows keyed by the parameters code. Most queries add the CODE_TECHNICIEN_BASE and
' CODE_REGION_BASE filter; the two deletability checks filter on region only. Each method opens
' its own short-lived data context, and writes call SubmitChanges step by step, so inserts go
' regional row first and deletes go the other way. Failures are caught and returned as False or
' Nothing, logged in most methods.
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Assembleur

Namespace Evremex.Repository
    ''' <summary>
    ''' Holds no fields, so every call starts from the database; the only Shared members are
    ''' GetParametresByCode and the two nutriment methods.
    ''' </summary>
    Public Class RecetteRegionalRepository
        Implements IRecetteRepository

        ''' <summary>
        ''' Lists one breeder's recipes for one atelier as light snapshots (code, name, creation
        ''' date), oldest first. Returns an empty list when none match and Nothing after any error,
        ''' so callers must test for both.
        ''' </summary>
        Public Function GetSnapshotEvremexes(codeEleveur As Integer, codeAtelier As Integer) As List(Of RecetteSnapshot) Implements IRecetteRepository.GetSnapshotEvremexes
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Dim parametresEleveurAtelier As List(Of EvremexRecetteParametres)
                Using dbContext As New EvremexDataContext
                    ' The sort key is read through the EvremexRecetteRegionalX association, so
                    ' rows come back ordered by their regional recipe's Date_creation.
                    parametresEleveurAtelier = (From source In dbContext.EvremexRecetteParametres
                                      Where source.Code_eleveur = codeEleveur AndAlso source.Code_atelier = codeAtelier AndAlso
                                      source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                      Order By source.EvremexRecetteRegionalX.Date_creation
                                      Select source).ToList
                    ' Mapped before the context is disposed, since it reads each regional recipe.
                    Return DbContextToModel(parametresEleveurAtelier)
                End Using
            Catch ex As Exception
                ' Errors are logged and swallowed; the Nothing returned next is the only sign of
                ' failure.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Fetches one parameters row by its code under the base user and region, without touching
        ''' the regional recipe. Used from Shared code, unlike the instance method GetElementById,
        ''' which runs the same query without logging the call.
        ''' </summary>
        Public Shared Function GetParametresByCode(codeParametres As Integer) As EvremexRecetteParametres
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim parametresTrouve As EvremexRecetteParametres
                Using dbContext As New EvremexDataContext
                    ' SingleOrDefault gives Nothing when no row matches and throws when two or
                    ' more do; the throw is caught below and also ends in Nothing.
                    parametresTrouve = (From source In dbContext.EvremexRecetteParametres
                                      Where source.Code_evremex_recette_parametres = codeParametres AndAlso
                                      source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                      Select source).SingleOrDefault
                End Using
                ' The returned entity outlives the context disposed just above, so only values it
                ' already holds should be relied on.
                Return parametresTrouve
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Rewrites an existing recipe from the model in three saved steps: regional combination
        ''' codes, then a full replace of its mix links, then the parameters row. Returns False if
        ''' either the regional row or the parameters row is missing, and False after any exception.
        ''' </summary>
        Public Function ModifierElement(mineralEvremex As MineralEvremex) As Boolean Implements IRecetteRepository.ModifierElement
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New EvremexDataContext

                    'Update de EvremexRecetteRegional       
                    Dim recetteRegionale As EvremexRecetteRegional = (From source In dbContext.EvremexRecetteRegional
                              Where source.Code_evremex_recette_regional = mineralEvremex.CodeRecette AndAlso
                              source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                              Select source).SingleOrDefault
                    ' A missing regional row stops the update before anything has been written.
                    If (Not IsNothing(recetteRegionale)) Then
                        With recetteRegionale
                            ' CodeBase is nullable; .Value throws when the combination has no
                            ' base, which lands in the Catch and returns False.
                            .Code_evremex_base_regional = mineralEvremex.Combinaison.CodeBase.Value
                            .Code_evremex_conditionnement_regional = mineralEvremex.Combinaison.Conditionnement.Code
                            .Code_evremex_formule_regional = mineralEvremex.Combinaison.Formule.CodeFormule
                            .Code_evremex_presentation_regional = mineralEvremex.Combinaison.Formule.Presentation.Code
                            .Code_module_regional = CodesModulesRegionaux.Evremex
                            ' The status marks the row as changed for whatever later reads Statut;
                            ' both updated rows here get AModifier, while new mix rows get Ajoute.
                            .Statut = StatutEnregistrement.AModifier
                        End With
                    Else
                        ' Leaving here also skips the mix and parameters steps below.
                        Return False
                    End If
                    ' Commits the regional update on its own before the mix links are touched.
                    dbContext.SubmitChanges()

                    'Delete de toutes les anciennes lignes de evremexRecetteRegionalMix
                    dbContext.EvremexRecetteRegionalMix.DeleteAllOnSubmit(
                        From source In dbContext.EvremexRecetteRegionalMix
                        Where source.Code_evremex_recette_regional = mineralEvremex.CodeRecette AndAlso
                        source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                        Select source)
                    ' Old links are deleted and committed first, so the inserts below start from
                    ' no links for this recipe; a mix appearing twice in the list gives two rows.
                    dbContext.SubmitChanges()
                    'Insert de toutes les lignes existantes dans evremexRecetteRegionalMix
                    'Insert du détail bol
                    ' As in AjouterElement, a Nothing Mixes list leaves the recipe without mixes.
                    If (Not IsNothing(mineralEvremex.Combinaison.Mixes)) Then
                        ' Links are rebuilt from the model's Mixes in list order, one row per
                        ' entry, under the same recipe code and base user and region.
                        For Each _mixEnCours As Mix In mineralEvremex.Combinaison.Mixes
                            ' Unlike AjouterElement, this initializer leaves Ordre_affichage
                            ' unset.
                            Dim evremexRecetteRegionalMix As New EvremexRecetteRegionalMix With {
                                .Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application,
                                .Code_evremex_recette_regional = mineralEvremex.CodeRecette,
                                .Code_evremex_mix_regional = _mixEnCours.Code,
                                .Code_user = CODE_TECHNICIEN_BASE,
                                .Code_region_user = CODE_REGION_BASE,
                                .Statut = StatutEnregistrement.Ajoute}
                            dbContext.EvremexRecetteRegionalMix.InsertOnSubmit(evremexRecetteRegionalMix)
                        Next
                    End If


                    ' Saves all new link rows at once; with no mixes there is nothing pending and
                    ' the call writes nothing.
                    dbContext.SubmitChanges()

                    'Modif de Evremex_recette parametre contenant les données du technicien 
                    'Le update des nutriments est traité dans UpdateParametreNutriment
                    Dim evremexRecetteParametre As EvremexRecetteParametres = (From source In dbContext.EvremexRecetteParametres
                                      Where source.Code_evremex_recette_parametres = mineralEvremex.CodeParametre AndAlso
                                      source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                      Select source).SingleOrDefault
                    ' The parameters row is found by CodeParametre, not through the recipe code,
                    ' so it must already exist with the base user and region.
                    If (Not IsNothing(evremexRecetteParametre)) Then
                        With evremexRecetteParametre
                            ' Affiche_produit and Obsolete are reset on every update, whatever the
                            ' stored row had.
                            .Affiche_produit = True
                            .Code_atelier = mineralEvremex.Combinaison.Atelier.Code_atelier
                            .Code_eleveur = mineralEvremex.Eleveur.Code_eleveur
                            .Commentaire = mineralEvremex.Commentaire
                            .Prix = mineralEvremex.Prix
                            .Cree_depuis_eleveur = mineralEvremex.CreeDepuisEleveur
                            .Code_module_regional = CodesModulesRegionaux.Evremex
                            .Nom = mineralEvremex.Nom
                            .Obsolete = False
                            .Date_calcul_prix = mineralEvremex.DateCalculPrix
                            .Code_evremex_tonnage_regional = mineralEvremex.Volume.Code
                            ' Nutriments are not touched here; they are saved separately with
                            ' SauvegarderNutriments.
                            .Statut = StatutEnregistrement.AModifier
                        End With
                    Else
                        ' By this point the regional row and its mix links are already committed;
                        ' False only reports the missing parameters row.
                        Return False
                    End If
                    ' Last commit; reaching the Return below means all three steps were saved.
                    dbContext.SubmitChanges()
                End Using

                ' True is returned only after the third SubmitChanges succeeds.
                Return True

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Called after the exception is logged and before returning False, on the same
                ' path as in the other write methods.
                GestionBase.DiscardInsertsAndDeletes()
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Creates a whole recipe from the model: regional row, then its mix links in display
        ''' order, then the parameters row that points back to the regional row. The recipe and
        ''' parameters codes come from the model, not from the database. Returns True only when all
        ''' saves succeed.
        ''' </summary>
        Public Function AjouterElement(mineralEvremex As MineralEvremex) As Boolean Implements IRecetteRepository.AjouterElement
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New EvremexDataContext
                    ''*******************************
                    ''Insert des paramètres de recette
                    ''******************************* 
                    'Insert Evremex recette région
                    Dim evremexRecetteRegional As New EvremexRecetteRegional With {
                         .Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application,
                        .Code_evremex_base_regional = mineralEvremex.Combinaison.CodeBase.Value,
                        .Code_evremex_conditionnement_regional = mineralEvremex.Combinaison.Conditionnement.Code,
                        .Code_evremex_formule_regional = mineralEvremex.Combinaison.Formule.CodeFormule,
                        .Code_evremex_presentation_regional = mineralEvremex.Combinaison.Formule.Presentation.Code,
                        .Code_evremex_recette_regional = mineralEvremex.CodeRecette,
                        .Code_module_regional = CodesModulesRegionaux.Evremex,
                        .Code_user = CODE_TECHNICIEN_BASE,
                        .Code_region_user = CODE_REGION_BASE,
                        .Date_creation = mineralEvremex.DateCreation,
                        .Statut = StatutEnregistrement.Ajoute}
                    ' The regional row is queued and then saved at once, before the link rows that
                    ' carry its code.
                    dbContext.EvremexRecetteRegional.InsertOnSubmit(evremexRecetteRegional)
                    ' Commits the regional row; a duplicate CodeRecette or a missing base value
                    ' fails here, before any link row exists.
                    dbContext.SubmitChanges()
                    ' Display order counter; with three mixes the rows get Ordre_affichage 1, 2
                    ' and 3 in list order.
                    Dim compteur As Integer = 1
                    'Insert dans evremex_recette_regional_mix
                    If (Not IsNothing(mineralEvremex.Combinaison.Mixes)) Then
                        'Insert du détail bol
                        For Each _mixEnCours As Mix In mineralEvremex.Combinaison.Mixes
                            ' Each link repeats the base user and region so the filtered reads and
                            ' deletes elsewhere in this class find it.
                            Dim evremexRecetteRegionalMix As New EvremexRecetteRegionalMix With {
                                .Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application,
                                .Code_evremex_recette_regional = mineralEvremex.CodeRecette,
                                .Code_evremex_mix_regional = _mixEnCours.Code,
                                .Code_user = CODE_TECHNICIEN_BASE,
                                .Code_region_user = CODE_REGION_BASE,
                                .Ordre_affichage = compteur,
                                .Statut = StatutEnregistrement.Ajoute}
                            ' Rows are only queued here; the single SubmitChanges after the loop
                            ' sends them all.
                            dbContext.EvremexRecetteRegionalMix.InsertOnSubmit(evremexRecetteRegionalMix)
                            compteur = compteur + 1
                        Next
                        ' Runs only when Mixes is not Nothing; an empty list saves nothing.
                        dbContext.SubmitChanges()
                    End If


                    ''Insert dans evremex_recette_parametre
                    'Insert Evremex recette Parametres                   
                    Dim evremexRecetteParametre As New EvremexRecetteParametres With {
                        .Code_evremex_recette_parametres = mineralEvremex.CodeParametre,
                        .Code_evremex_recette_regional = evremexRecetteRegional.Code_evremex_recette_regional,
                        .Affiche_produit = True,
                        .Code_atelier = mineralEvremex.Combinaison.Atelier.Code_atelier,
                        .Code_eleveur = mineralEvremex.Eleveur.Code_eleveur,
                        .Code_user = CODE_TECHNICIEN_BASE,
                        .Code_region_user = CODE_REGION_BASE,
                        .Prix = mineralEvremex.Prix,
                        .Commentaire = mineralEvremex.Commentaire,
                        .Cree_depuis_eleveur = mineralEvremex.CreeDepuisEleveur,
                        .Code_module_regional = CodesModulesRegionaux.Evremex,
                        .Date_calcul_prix = mineralEvremex.DateCalculPrix,
                        .Nom = mineralEvremex.Nom,
                        .Obsolete = False,
                        .Code_evremex_tonnage_regional = mineralEvremex.Volume.Code,
                        .Statut = StatutEnregistrement.Ajoute}
                    ' The parameters row takes its recipe code from the saved regional entity, the
                    ' same value as mineralEvremex.CodeRecette.
                    dbContext.EvremexRecetteParametres.InsertOnSubmit(evremexRecetteParametre)
                    dbContext.SubmitChanges()
                End Using

                ' True means the regional row, any mix links and the parameters row were all
                ' saved.
                Return True

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Reached after the log entry, whichever of the three saves failed.
                GestionBase.DiscardInsertsAndDeletes()
                Return False
            End Try
        End Function

        'Vérifie si la evremex est modifiable par rapport à son origine

        Public Function IsEvremexModifiable(CodeParametres As Integer?, CodeRation As Integer?) As Boolean Implements IRecetteRepository.IsEvremexModifiable
            ' Reads through a Basesandeasy context, not EvremexDataContext, and logs nothing: any
            ' exception just yields False, meaning not modifiable.
            Try
                Using dbContext As New Basesandeasy

                    'Récupération de la recette parmi les recettes techniciens 
                    Dim parametresRecette As EvremexRecetteParametres = (From source In dbContext.EvremexRecetteParametres
                                   Where source.Code_evremex_recette_parametres = CodeParametres AndAlso
                                   source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                   Select source).FirstOrDefault
                    ' A missing parameters row skips the breeder-screen check and goes straight to
                    ' counting calculations.
                    If (Not IsNothing(parametresRecette)) Then
                        'Si dans la table de la recette en cours, la recette est renseignée comme créée depuis l'écran éleveur
                        If (parametresRecette.Cree_depuis_eleveur = True) Then
                            'Et que la base initiale est modifiée, il ne faut pas supprimer
                            If (Not IsNothing(CodeRation)) Then
                                ' A recipe created from the breeder screen is locked as soon as a
                                ' ration code is passed, whatever the calculation count.
                                Return False
                            End If
                        End If
                    End If

                    'Récupération de tous les calculs associés à la recette créée sur l'écran recette
                    'en cours côté technicien seulement au nombre de 1.
                    Dim calculs As List(Of Integer) = (From source In dbContext.Calcul
                       Where source.Code_evremex_recette_parametres = CodeParametres AndAlso
                        source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                       Select source.Code_calcul).ToList
                    'S'il existe plus d'1 calcul, on ne peut pas modifier la ration de base 
                    If calculs.Count > 1 Then
                        'On ne fait rien
                        Return False
                    ElseIf calculs.Count = 1 Then
                        'Si on a reçu le calcul de base - appel depuis alerte confirmation QMixdelorScreen
                        If (Not IsNothing(CodeRation)) Then
                            'Si le calcul est le calcul de base, on a l'autorisation d'update
                            If (calculs.First = CodeRation) Then
                                ' Example: the only calculation is 42 and CodeRation is 42, so the
                                ' recipe may be modified; with CodeRation 17 or Nothing the next
                                ' line returns False.
                                Return True
                            End If
                        End If
                        ' One calculation that is not the given base ration blocks changes.
                        Return False
                    Else
                        ' No calculation uses these parameters, so changes are allowed.
                        Return True
                    End If

                End Using

            Catch ex As Exception
                ' Errors end in False, the same answer as a blocked recipe.
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Finds this breeder and atelier's parameter rows whose regional recipe has the same base
        ''' and formula as the model, so a caller can spot a duplicate combination. Returns an empty
        ''' list when nothing matches and Nothing after an error.
        ''' </summary>
        Friend Function GetRecetteExistant(code_atelier As Integer, code_eleveur As Integer, evremexRecetteX As MineralEvremex) As List(Of EvremexRecetteParametres) Implements IRecetteRepository.GetRecetteExistant
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Dim existingRecettes As List(Of EvremexRecetteParametres)
                Using dbContext As New EvremexDataContext
                    ' The two From sources joined by the recipe-code equality act as an inner
                    ' join; the base code is compared in SQL, the formula is checked afterwards.
                    existingRecettes = (From source In dbContext.EvremexRecetteParametres, sourceCM In dbContext.EvremexRecetteRegional
                        Where source.Code_atelier = code_atelier AndAlso
                        source.Code_eleveur = code_eleveur AndAlso
                        source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE AndAlso
                        sourceCM.Code_evremex_base_regional = evremexRecetteX.Combinaison.Base.Code AndAlso
                        sourceCM.Code_evremex_recette_regional = source.Code_evremex_recette_regional AndAlso
                        sourceCM.Code_user = CODE_TECHNICIEN_BASE AndAlso sourceCM.Code_region_user = CODE_REGION_BASE
                        Select source).ToList
                    'Filtrage sur le code_formule tout en sachant que la clé unique est composée de la clé primaire (formule/code recette recette_regional) + Base + Conditionnement
                    Dim existingRecettesFinal As New List(Of EvremexRecetteParametres)
                    ' Runs inside the Using block because each row's regional recipe is read
                    ' through its association, which needs the open context.
                    For Each existingRecette As EvremexRecetteParametres In existingRecettes
                        ' Example: two rows share base and atelier, one with the model's formula
                        ' code and one with another; only the first is kept.
                        If existingRecette.EvremexRecetteRegionalX.Code_evremex_formule_regional = evremexRecetteX.Combinaison.Formule.CodeFormule Then
                            existingRecettesFinal.Add(existingRecette)
                        End If
                    Next
                    ' Returned from inside the Using block; the context is disposed as the method
                    ' exits.
                    Return existingRecettesFinal
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' An error gives Nothing, unlike the empty list returned when there is simply no
                ' match.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same query as GetParametresByCode, as an instance method and without logging the call.
        ''' Gives Nothing for a missing row, for more than one match and for any error.
        ''' </summary>
        Public Function GetElementById(codeMineral As Integer) As EvremexRecetteParametres Implements IRecetteRepository.GetElementById
            Try
                Using dbContext As New EvremexDataContext
                    Dim parametresTrouve As EvremexRecetteParametres
                    parametresTrouve = (From source In dbContext.EvremexRecetteParametres
                                         Where source.Code_evremex_recette_parametres = codeMineral AndAlso
                                         source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                         Select source).SingleOrDefault
                    ' When no row matches, execution falls through to the shared Return Nothing at
                    ' the end.
                    If (Not IsNothing(parametresTrouve)) Then
                        Return parametresTrouve
                    End If
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            ' Shared exit for the no-row and error paths.
            Return Nothing
        End Function

        Public Function GetElementByFormule(code_evremex_base As Integer?, code_evremex_formule As Integer?) As MineralEvremex Implements IRecetteRepository.GetElementByFormule
            Return Nothing
        End Function

        ''' <summary>
        ''' Deletes every nutriment row of the recipe's parameters code under the base user and
        ''' region, in one SubmitChanges. True also when there was nothing to delete.
        ''' </summary>
        Public Shared Function SupprimerNutriments(recette As MineralEvremex) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New EvremexDataContext
                    'Suppression des nutriments existants            
                    dbContext.EvremexRecetteparametresNutriment.DeleteAllOnSubmit(From el As EvremexRecetteParametresNutriment In dbContext.EvremexRecetteparametresNutriment
                                                                     Where el.Code_evremex_recette_parametres = recette.CodeParametre AndAlso
                                                                     el.Code_user = CODE_TECHNICIEN_BASE AndAlso el.Code_region_user = CODE_REGION_BASE)
                    ' No explicit transaction here; the delete is sent by this single
                    ' SubmitChanges.
                    dbContext.SubmitChanges()
                End Using
                Return True
            Catch ex As Exception
                ' Uses ErrorWithoutMessage, unlike the other methods, which call ErrorMessage.
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Nutrients are replaced, not merged. All existing rows for CodeParametre are deleted
        ''' and the current list is inserted in one transaction, so a failed insert keeps the old
        ''' rows. A Nothing list just clears the nutrients. False means the save failed.
        ''' </summary>
        Public Shared Function SauvegarderNutriments(_parametresRecetteEnCours As MineralEvremex) As Boolean
            ' An empty, non-Nothing list takes the transactional path and ends like a Nothing
            ' list: the old rows are deleted and none are inserted.
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                If (Not IsNothing(_parametresRecetteEnCours.Combinaison.ListeNutriments)) Then
                    Using dbContext As New EvremexDataContext
                        ' The connection is opened by hand so a transaction can be set on the
                        ' context; both SubmitChanges calls below then run inside it.
                        dbContext.Connection.Open()
                        ' The delete and the inserts share this transaction, so a failed insert
                        ' keeps the old nutriments.
                        dbContext.Transaction = dbContext.Connection.BeginTransaction()
                        'Suppression des nutriments existants
                        dbContext.EvremexRecetteparametresNutriment.DeleteAllOnSubmit(From el As EvremexRecetteParametresNutriment In dbContext.EvremexRecetteparametresNutriment
                                                                         Where el.Code_evremex_recette_parametres = _parametresRecetteEnCours.CodeParametre AndAlso
                                                                         el.Code_user = CODE_TECHNICIEN_BASE AndAlso el.Code_region_user = CODE_REGION_BASE)
                        ' The delete is sent but not yet committed, so a duplicate nutriment code
                        ' in the new list does not clash with old rows.
                        dbContext.SubmitChanges()
                        'Insertion des nutriments                
                        For Each _nutrimentEnCours As Model.Nutriment In _parametresRecetteEnCours.Combinaison.ListeNutriments
                            ' One row per model nutriment, holding its code and value; list order
                            ' is not stored.
                            Dim evremexRecetteParametresNutriment As New EvremexRecetteParametresNutriment With {
                                .Code_evremex_recette_parametres = _parametresRecetteEnCours.CodeParametre,
                              .Code_user = CODE_TECHNICIEN_BASE,
                            .Code_region_user = CODE_REGION_BASE,
                                  .Code_nutriment = _nutrimentEnCours.CodeNutriment,
                                  .Valeur = _nutrimentEnCours.Valeur,
                                  .Statut = StatutEnregistrement.Ajoute}
                            ' Queued only; nothing reaches the database until the SubmitChanges
                            ' after the loop.
                            dbContext.EvremexRecetteparametresNutriment.InsertOnSubmit(evremexRecetteParametresNutriment)
                        Next
                        ' Sends all inserts inside the open transaction.
                        dbContext.SubmitChanges()
                        ' Commit is the last step; an exception before it skips the commit, and
                        ' the uncommitted changes go away with the disposed context.
                        dbContext.Transaction.Commit()
                    End Using
                Else
                    ' A Nothing list only clears the nutriments, with the outcome of
                    ' SupprimerNutriments returned as is.
                    Return SupprimerNutriments(_parametresRecetteEnCours)
                End If
                ' Reached only after the transactional path has committed.
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
                Return False
            End Try
        End Function

        ' Evremexes
        Private Function DbContextToModel(dbContext As EvremexRecetteParametres) As RecetteSnapshot
            ' Builds a snapshot with only the code, the name and the regional creation date;
            ' Nothing maps to Nothing.
            If Not IsNothing(dbContext) Then
                Dim mineralEvremexCree = New RecetteSnapshot With {.Code = dbContext.Code_evremex_recette_parametres, .Nom = dbContext.Nom}
                ' Date_creation.Value throws when the regional row has no creation date; in
                ' GetSnapshotEvremexes that throw ends the whole call with Nothing.
                If (Not IsNothing(dbContext.EvremexRecetteRegionalX)) Then mineralEvremexCree.DateCreation = dbContext.EvremexRecetteRegionalX.Date_creation.Value
                Return mineralEvremexCree
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Maps each row in order; a Nothing list gives Nothing and keeps the caller's null check
        ''' meaningful.
        ''' </summary>
        Private Function DbContextToModel(dbcontext As List(Of EvremexRecetteParametres)) As List(Of RecetteSnapshot)
            If Not IsNothing(dbcontext) Then
                Dim dbList As New List(Of RecetteSnapshot)
                ' Each element goes through the single-row overload, so a Nothing element becomes
                ' a Nothing entry rather than being skipped.
                For Each EvremexRecetteParametres As EvremexRecetteParametres In dbcontext
                    dbList.Add(Me.DbContextToModel(EvremexRecetteParametres))
                Next
                Return dbList
            Else
                ' A Nothing input list gives Nothing rather than an empty list.
                Return Nothing
            End If
        End Function

        'MIX
        Private Function DbContextToModel(dbContext As EvremexMixRegional) As Mix
            ' A Mix built here carries only its code, name and illustration path; the other model
            ' fields stay at their defaults.
            If Not IsNothing(dbContext) Then
                Dim mixCree = New Mix With {
                            .Code = dbContext.Code_evremex_mix_regional,
                             .Nom = dbContext.Nom,
                                .CheminIllustration = dbContext.Chemin_illustration
                            }
                Return mixCree
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Same pattern as the snapshot list overload: order kept, Nothing in gives Nothing out.
        ''' </summary>
        Private Function DbContextToModel(dbcontext As List(Of EvremexMixRegional)) As List(Of Mix)
            If Not IsNothing(dbcontext) Then
                Dim dbList As New List(Of Mix)
                For Each EvremexMixRegional As EvremexMixRegional In dbcontext
                    dbList.Add(Me.DbContextToModel(EvremexMixRegional))
                Next
                Return dbList
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' Returns the mixes linked to one regional recipe, read from the mix table through the
        ''' link rows. The mix must belong to the current application and to the same region as the
        ''' link row.
        ''' </summary>
        Public Function GetListMixesById(codeRecette As Integer) As List(Of Mix) Implements IRecetteRepository.GetListMixesById
            Try
                Using dbContextMix As New EvremexDataContext
                    ' Récupère les mix appartenant à la recette
                    Dim queryResultMix = (From sourceDetaill In dbContextMix.EvremexRecetteRegionalMix
                            Join sourceMix In dbContextMix.EvremexMixRegional On sourceDetaill.Code_evremex_mix_regional Equals sourceMix.Code_evremex_mix_regional
                            Where sourceDetaill.Code_evremex_recette_regional = codeRecette AndAlso
                             sourceDetaill.Code_user = CODE_TECHNICIEN_BASE AndAlso sourceDetaill.Code_region_user = CODE_REGION_BASE AndAlso
                            sourceMix.Code_evremex_mix_regional = sourceDetaill.Code_evremex_mix_regional AndAlso
                            sourceMix.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application AndAlso
                            sourceDetaill.Code_region_user = sourceMix.Code_region
                            Select sourceMix).ToList
                    ' ToList yields a list, possibly empty, so a recipe with no mixes gives an
                    ' empty list.
                    If Not IsNothing(queryResultMix) Then
                        Return DbContextToModel(queryResultMix)
                    End If
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            ' Reached only after an exception; callers see Nothing only on error.
            Return Nothing
        End Function

        ''' <summary>
        ''' A packaging code may be removed only if no regional recipe in the base region uses it,
        ''' whichever user owns the recipe.
        ''' </summary>
        Public Function IsConditionnementSupprimable(codeConditionnement As Integer) As Boolean Implements IRecetteRepository.IsConditionnementSupprimable
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Dim recettes As List(Of EvremexRecetteRegional)
                Using dbContext As New EvremexDataContext
                    ' Unlike most queries here, there is no Code_user filter, so recipes of every
                    ' user in the region count.
                    recettes = (From source In dbContext.EvremexRecetteRegional
                                  Where source.Code_region_user = CODE_REGION_BASE AndAlso
                                  source.Code_evremex_conditionnement_regional = codeConditionnement
                                  Select source).ToList
                End Using
                ' Example: one recipe in the region uses the code, so the count is 1 and the
                ' answer is False.
                If recettes.Count = 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' An error gives False, so a failed check never reports the code as removable.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same check as IsConditionnementSupprimable, done on parameter rows for a tonnage code:
        ''' any row in the base region blocks removal.
        ''' </summary>
        Public Function IsTonnageSupprimable(code_evremex_tonnage_regional As Integer) As Boolean Implements IRecetteRepository.IsTonnageSupprimable
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim recettes As List(Of EvremexRecetteParametres)
                Using dbContext As New EvremexDataContext
                    ' Filters on region only, so parameter rows of every user count.
                    recettes = (From source In dbContext.EvremexRecetteParametres
                                  Where source.Code_region_user = CODE_REGION_BASE AndAlso
                                   source.Code_evremex_tonnage_regional = code_evremex_tonnage_regional
                                  Select source).ToList
                End Using
                ' True only for an empty result; an error also gives False below.
                If recettes.Count = 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Saves a newly computed price on the recipe's parameters row and stamps the calculation
        ''' date. A Sub, so a missing row or a failure cannot be seen by the caller.
        ''' </summary>
        Public Sub SauvegarderPrixCalculer(mineralEnCours As MineralEvremex) Implements IRecetteRepository.SauvegarderPrixCalculer
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using dbContext As New EvremexDataContext
                    ' Found by CodeParametre under the base user and region.
                    Dim parametresRecette As EvremexRecetteParametres = (From source In dbContext.EvremexRecetteParametres
                                      Where source.Code_evremex_recette_parametres = mineralEnCours.CodeParametre AndAlso
                                      source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                      Select source).SingleOrDefault
                    ' A missing row is skipped; SubmitChanges below then has nothing to send.
                    If (Not IsNothing(parametresRecette)) Then
                        parametresRecette.Prix = mineralEnCours.Prix
                        ' The stamp is the current local time, not the model's DateCalculPrix,
                        ' which AjouterElement and ModifierElement write.
                        parametresRecette.Date_calcul_prix = DateTime.Now
                    End If
                    ' Sends the price and date change; runs whether or not a row was found.
                    dbContext.SubmitChanges()
                End Using
            Catch ex As Exception
                ' Errors are only logged; the stored price stays as it was.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Sub
        ''' <summary>
        ''' Deletes a whole recipe found by its parameters code, committing after each step: detach
        ''' the ration's calculation, delete the mix links, the parameters row, then the regional
        ''' row. Returns True also when no parameters row exists, since there is nothing to delete.
        ''' </summary>
        Public Function SupprimerRecetteParID(codeParametres As Integer, ByVal codeRation As Integer) As Boolean Implements IRecetteRepository.SupprimerRecetteParID
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using dbContext As New EvremexDataContext
                    ' 1) Récupèration des Parametres : code_recette_regional
                    Dim parametres As EvremexRecetteParametres = (From source In dbContext.EvremexRecetteParametres
                                      Where source.Code_evremex_recette_parametres = codeParametres AndAlso
                                      source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                      Select source).SingleOrDefault
                    ' Everything below needs the parameters row, which gives the regional recipe
                    ' code.
                    If (Not IsNothing(parametres)) Then
                        Dim recetteRegionale As EvremexRecetteRegional
                        ' 2a) Supprimer la relation entre les nutriments et la recette (modifiée) : la recette nutriment est hors JalveLio
                        'Ajout 29/01/2014
                        Dim calculTrouve As Calcul
                        ' A codeRation of 0 or less skips the calculation lookup; e.g. 0 leaves
                        ' every calculation as it is.
                        If (codeRation > 0) Then
                            ' The calculation is matched on its own code with the base user and
                            ' region, not on the parameters code.
                            calculTrouve = (From source In dbContext.Calcul
                                Where source.Code_calcul = codeRation AndAlso
                                source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                Select source).SingleOrDefault
                            If (Not IsNothing(calculTrouve)) Then
                                ' The link to these parameters is cleared and saved before the
                                ' parameters row itself is deleted.
                                calculTrouve.Code_evremex_recette_parametres = Nothing
                                dbContext.SubmitChanges()
                            End If
                        End If

                        'Récupération du code_recette_regional
                        Dim code_recette_regional As Integer = parametres.Code_evremex_recette_regional.Value

                        ' 2b) Suppression du découpage de la recette existante
                        'Ajout 2012-12-27
                        dbContext.EvremexRecetteRegionalMix.DeleteAllOnSubmit(From source In dbContext.EvremexRecetteRegionalMix
                                Where source.Code_evremex_recette_regional = code_recette_regional AndAlso
                                source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE)
                        ' The mix links are committed as deleted before the parameters and
                        ' regional rows go.
                        dbContext.SubmitChanges()

                        ' 3) Récupération du détail de la recette : code_recette_regional
                        recetteRegionale = (From source In dbContext.EvremexRecetteRegional
                            Where source.Code_evremex_recette_regional = code_recette_regional AndAlso
                            source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                                                    Select source).SingleOrDefault

                        ' 4) Effacer les parametres de recette
                        dbContext.EvremexRecetteParametres.DeleteOnSubmit(parametres)
                        ' The parameters row goes first because it holds the regional code read
                        ' above.
                        dbContext.SubmitChanges()

                        ' 5) Effacer le détail de la recette
                        dbContext.EvremexRecetteRegional.DeleteOnSubmit(recetteRegionale)
                        ' The regional row is deleted last, after the link rows and parameters row
                        ' that carried its code.
                        dbContext.SubmitChanges()
                    End If
                End Using
                ' True covers both a full delete and the case where no parameters row was found.
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
                ' Steps committed before the failure stay committed; False only reports that the
                ' sequence did not finish.
                Return False
            End Try
        End Function

    End Class
End Namespace
