' Stores and reads Evremex mineral recettes as pairs of rows. An EvremexRecette row holds the
' base, formule, conditionnement, presentation and up to three mixes, and an
' EvremexRecetteParametres row holds the breeder, atelier, price and name and points to its
' recette through Code_evremex_recette. Nutrient rows hang off the parameters code. Adding writes
' the recette before its parameters, and deleting first unlinks a Calcul, then removes the
' parameters, then the recette. Every query is limited to CODE_TECHNICIEN_BASE and
' CODE_REGION_BASE, and each method opens its own short-lived context, EvremexDataContext or, in
' two cases, Basesandeasy. Exceptions are caught and logged rather than thrown, giving Nothing or
' False where a result is expected.
Imports System.Data.Linq.SqlClient
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model
Imports LansaTro.CalculConseilFab.Repository
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Data.Linq

Namespace Evremex.Repository
Public Class RecetteMondialRepository
Implements IRecetteRepository


    ''' <summary>
    ''' Returns one snapshot per parameters row of this breeder and atelier, oldest first by the
    ''' Date_creation of the linked recette; no match gives an empty list. The mapping runs inside
    ''' the Using block because DbContextToModel reads the EvremexRecetteX link, which LINQ to SQL
    ''' loads lazily and cannot load once the context is disposed. Any exception, including one from
    ''' a recette with no Date_creation, is logged and gives Nothing rather than a partial list.
    ''' </summary>
    Public Function GetSnapshotEvremexes(codeEleveur As Integer, codeAtelier As Integer) As List(Of RecetteSnapshot) Implements IRecetteRepository.GetSnapshotEvremexes
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listParams As List(Of EvremexRecetteParametres)
            Using db As New EvremexDataContext
                listParams = db.EvremexRecetteParametres.Where(Function(source) _
                                                                source.Code_eleveur = codeEleveur _
                                                                And source.Code_atelier = codeAtelier _
                                                                And source.Code_user = CODE_TECHNICIEN_BASE _
                                                                And source.Code_region_user = CODE_REGION_BASE _
                                                                    ) _
                                                                    .OrderBy(Function(source) source.EvremexRecetteX.Date_creation) _
                                                                    .ToList

                Return DbContextToModel(listParams)
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retourne les paramètres d'une recette mondial à partir de son code.
    ''' </summary>
    ''' <param name="codeParametres">Code d'une recette mondial.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetParametresByCode(codeParametres As Integer) As EvremexRecetteParametres
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim params As EvremexRecetteParametres
            Using db As New EvremexDataContext
                ' SingleOrDefault gives Nothing when no row matches and throws when more than one
                ' does; that exception is caught and also gives Nothing, so the caller sees the
                ' same result for a missing code and an ambiguous one.
                params = db.EvremexRecetteParametres.Where(Function(source) _
                                                                    source.Code_evremex_recette_parametres = codeParametres _
                                                                        And source.Code_user = CODE_TECHNICIEN_BASE _
                                                                        And source.Code_region_user = CODE_REGION_BASE _
                                                                        ).SingleOrDefault()
            End Using
            Return params
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Supprime la recette mondiale à partir de son code.
    ''' Attention, suppression physique
    ''' </summary>
    ''' <param name="codeParametres">Le code des paramètres de la recette mondiale.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SupprimerRecetteParID(codeParametres As Integer, codeRation As Integer) As Boolean Implements IRecetteRepository.SupprimerRecetteParID
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db As New EvremexDataContext
                Dim param = db.EvremexRecetteParametres.Where(Function(source) _
                                                                    source.Code_evremex_recette_parametres = codeParametres _
                                                                        And source.Code_user = CODE_TECHNICIEN_BASE _
                                                                        And source.Code_region_user = CODE_REGION_BASE _
                                                                        ).SingleOrDefault()

                ' When no parameters row matches, nothing is deleted and the method still returns
                ' True; False comes only from an exception.
                If Not IsNothing(param) Then
                    ' A positive codeRation first detaches that Calcul by clearing its
                    ' Code_evremex_recette_parametres and saving, so the Calcul row survives and
                    ' no longer points at the row about to be removed; zero or a negative code
                    ' skips this step. Example: codeParametres 12 with codeRation 40 clears the
                    ' link on Calcul 40, then deletes parameters 12 and its recette.
                    If codeRation > 0 Then
                        Dim calcul = db.Calcul.Where(Function(source) _
                                                         source.Code_calcul = codeRation _
                                                             And source.Code_user = CODE_TECHNICIEN_BASE _
                                                             And source.Code_region_user = CODE_REGION_BASE _
                                                                                    ).SingleOrDefault()

                        If Not IsNothing(calcul) Then
                            calcul.Code_evremex_recette_parametres = Nothing
                            db.SubmitChanges()
                        End If
                    End If

                    ' .Value throws when the parameters row has no recette code; the exception
                    ' path then logs, calls GestionBase.DiscardInsertsAndDeletes and returns
                    ' False, while the Calcul unlink already submitted stays saved.
                    Dim code_evremex_recette = param.Code_evremex_recette.Value

                    Dim recette = db.EvremexRecette.Where(Function(source) _
                                                                    source.Code_evremex_recette = code_evremex_recette _
                                                                 And source.Code_user = CODE_TECHNICIEN_BASE _
                                                                 And source.Code_region_user = CODE_REGION_BASE _
                                                                        ).SingleOrDefault()
                    ' The parameters row is deleted and submitted before the recette row because
                    ' it is the parameters that carry Code_evremex_recette.
                    db.EvremexRecetteParametres.DeleteOnSubmit(param)
                    ' Each SubmitChanges in this method commits on its own, as no transaction
                    ' spans them, so a failure on the recette delete leaves the parameters row
                    ' already removed.
                    db.SubmitChanges()

                    db.EvremexRecette.DeleteOnSubmit(recette)
                    db.SubmitChanges()
                End If

            End Using

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Met à jour les données du tableau dans la base
    ''' </summary>
    ''' <param name="mineralEvremex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModifierElement(mineralEvremex As MineralEvremex) As Boolean Implements IRecetteRepository.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db As New EvremexDataContext
                ' The recette is found by mineralEvremex.CodeRecette and the parameters row by
                ' CodeParametre, and both must exist; when the recette is missing nothing is
                ' written and False is returned.
                Dim EvremexRecette = db.EvremexRecette.Where(Function(source) _
                                                                        source.Code_evremex_recette = mineralEvremex.CodeRecette _
                                                                        And source.Code_user = CODE_TECHNICIEN_BASE _
                                                                        And source.Code_region_user = CODE_REGION_BASE _
                                                                        ).SingleOrDefault()

                If Not IsNothing(EvremexRecette) Then
                    With EvremexRecette
                        ' CodeBase.Value throws when the combinaison has no base code; the
                        ' exception path returns False before anything has been saved.
                        .Code_evremex_base = mineralEvremex.Combinaison.CodeBase.Value
                        .Code_evremex_conditionnement = mineralEvremex.Combinaison.Conditionnement.Code
                        .Code_evremex_formule = mineralEvremex.Combinaison.Formule.CodeFormule
                        ' Mixes are mapped in list order onto the three mix slots, slots past the
                        ' end of the list are cleared, and any mix after the third is not stored.
                        ' Example: two mixes with codes 5 and 8 give mix_1 = 5, mix_2 = 8 and
                        ' mix_3 = Nothing.
                        If mineralEvremex.Combinaison.Mixes.Count > 0 Then
                            .Code_evremex_mix_1 = mineralEvremex.Combinaison.Mixes.Item(0).Code
                        Else
                            .Code_evremex_mix_1 = Nothing
                        End If
                        If mineralEvremex.Combinaison.Mixes.Count > 1 Then
                            .Code_evremex_mix_2 = mineralEvremex.Combinaison.Mixes.Item(1).Code
                        Else
                            .Code_evremex_mix_2 = Nothing
                        End If
                        If mineralEvremex.Combinaison.Mixes.Count > 2 Then
                            .Code_evremex_mix_3 = mineralEvremex.Combinaison.Mixes.Item(2).Code
                        Else
                            .Code_evremex_mix_3 = Nothing
                        End If
                        .Code_evremex_presentation = mineralEvremex.Combinaison.Formule.Presentation.Code

                        .Statut = StatutEnregistrement.AModifier
                    End With
                Else
                    Return False
                End If
                ' The recette is saved before the parameters row is fetched, so when that row is
                ' missing the method returns False with the recette changes already committed.
                db.SubmitChanges()

                Dim parametre = db.EvremexRecetteParametres.Where(Function(source) _
                                                                        source.Code_evremex_recette_parametres = mineralEvremex.CodeParametre _
                                                                        And source.Code_user = CODE_TECHNICIEN_BASE _
                                                                        And source.Code_region_user = CODE_REGION_BASE _
                                                                        ).SingleOrDefault()

                If Not IsNothing(parametre) Then
                    With parametre
                        ' Affiche_produit and Obsolete are forced back to True and False on every
                        ' update, whatever they held before.
                        .Affiche_produit = True
                        .Code_atelier = mineralEvremex.Combinaison.Atelier.Code_atelier
                        .Code_eleveur = mineralEvremex.Eleveur.Code_eleveur
                        .Commentaire = mineralEvremex.Commentaire
                        .Prix = mineralEvremex.Prix
                        .Cree_depuis_eleveur = mineralEvremex.CreeDepuisEleveur
                        ' The regional module is always Evremex, whatever the incoming value.
                        .Code_module_regional = CodesModulesRegionaux.Evremex
                        .Date_calcul_prix = mineralEvremex.DateCalculPrix
                        .Nom = mineralEvremex.Nom
                        .Obsolete = False
                        .Volume = mineralEvremex.Volume.Valeur
                        .Statut = StatutEnregistrement.AModifier
                    End With
                Else
                    Return False
                End If

                db.SubmitChanges()
            End Using

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Met à jour les données du tableau dans la base
    ''' </summary>
    ''' <param name="mineralEvremex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AjouterElement(mineralEvremex As MineralEvremex) As Boolean Implements IRecetteRepository.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The recette key is set from mineralEvremex.CodeRecette and the parameters key from
            ' CodeParametre, and the recette also records the current application code from
            ' GestionInterfaces.ApplicationJalveLio.
            Using db As New EvremexDataContext
                ' Both rows are stamped StatutEnregistrement.Ajoute; ModifierElement later switches them to
                ' AModifier.
                Dim EvremexRecette As New EvremexRecette With _
                    {
                    .Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application,
                    .Code_evremex_base = mineralEvremex.Combinaison.CodeBase.Value,
                    .Code_evremex_conditionnement = mineralEvremex.Combinaison.Conditionnement.Code,
                    .Code_evremex_formule = mineralEvremex.Combinaison.Formule.CodeFormule,
                    .Code_evremex_presentation = mineralEvremex.Combinaison.Formule.Presentation.Code,
                    .Code_evremex_recette = mineralEvremex.CodeRecette,
                    .Code_user = CODE_TECHNICIEN_BASE,
                    .Code_region_user = CODE_REGION_BASE,
                    .Date_creation = mineralEvremex.DateCreation,
                    .Statut = StatutEnregistrement.Ajoute
                    }
                ' Unlike ModifierElement, slots with no mix are simply left unset on the new
                ' entity, and mixes beyond the third are ignored here too.
                If mineralEvremex.Combinaison.Mixes.Count > 0 Then
                    EvremexRecette.Code_evremex_mix_1 = mineralEvremex.Combinaison.Mixes.Item(0).Code
                End If
                If mineralEvremex.Combinaison.Mixes.Count > 1 Then
                    EvremexRecette.Code_evremex_mix_2 = mineralEvremex.Combinaison.Mixes.Item(1).Code
                End If
                If mineralEvremex.Combinaison.Mixes.Count > 2 Then
                    EvremexRecette.Code_evremex_mix_3 = mineralEvremex.Combinaison.Mixes.Item(2).Code
                End If

                ' The recette is submitted on its own first, so the parameters row inserted below,
                ' which refers to it through Code_evremex_recette, is written after the recette
                ' exists.
                db.EvremexRecette.InsertOnSubmit(EvremexRecette)

                db.SubmitChanges()

                ' Code_evremex_recette is read back from the submitted recette entity rather than
                ' from mineralEvremex, so the link uses the value the recette holds after its
                ' insert.
                Dim parametre As New EvremexRecetteParametres With _
                    {
                    .Code_evremex_recette_parametres = mineralEvremex.CodeParametre,
                    .Code_evremex_recette = EvremexRecette.Code_evremex_recette,
                    .Affiche_produit = True,
                    .Code_atelier = mineralEvremex.Combinaison.Atelier.Code_atelier,
                    .Code_eleveur = mineralEvremex.Eleveur.Code_eleveur,
                    .Code_user = CODE_TECHNICIEN_BASE,
                    .Code_region_user = CODE_REGION_BASE,
                    .Commentaire = mineralEvremex.Commentaire,
                    .Prix = mineralEvremex.Prix,
                    .Cree_depuis_eleveur = mineralEvremex.CreeDepuisEleveur,
                    .Code_module_regional = CodesModulesRegionaux.Evremex,
                    .Date_calcul_prix = mineralEvremex.DateCalculPrix,
                    .Nom = mineralEvremex.Nom,
                    .Obsolete = False,
                    .Volume = mineralEvremex.Volume.Valeur,
                    .Statut = StatutEnregistrement.Ajoute
                    }

                db.EvremexRecetteParametres.InsertOnSubmit(parametre)

                ' If this second submit fails, the recette committed above remains without a
                ' parameters row while the method returns False.
                db.SubmitChanges()
            End Using

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Indique si les paramètres + la ration sont modifiables.
    ''' </summary>
    ''' <param name="CodeParametres">Code des paramètres d'un Evremex. s'il est renseigne, alors iol s'agit d'une modification.</param>
    ''' <param name="CodeRation">Code de la ration pour lequelle le Evremex a été créé.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsEvremexModifiable(CodeParametres As Integer?, CodeRation As Integer?) As Boolean Implements IRecetteRepository.IsEvremexModifiable

        ' There is no entry log here, and any exception gives False without being logged.
        Try
            Using dbcontext As New Basesandeasy
                ' Uses the Basesandeasy context rather than EvremexDataContext, and
                ' FirstOrDefault, so several matching parameters rows do not throw here.
                Dim parametre As EvremexRecetteParametres = (From source In dbcontext.EvremexRecetteParametres _
                 Where source.Code_evremex_recette_parametres = CodeParametres _
                 And source.Code_user = CODE_TECHNICIEN_BASE _
                 And source.Code_region_user = CODE_REGION_BASE _
                 ).FirstOrDefault


                ' A parameters row created from the breeder (Cree_depuis_eleveur) cannot be
                ' modified from a ration: with a CodeRation supplied the answer is False at once.
                ' When no parameters row is found, or no CodeRation is given, the decision falls
                ' to the ration count below.
                If Not IsNothing(parametre) Then
                    Dim flag = parametre.Cree_depuis_eleveur
                    If flag AndAlso Not IsNothing(CodeRation) Then
                        Return False
                    End If
                End If

                ' The codes of the Calcul rows linked to these parameters decide the rest: none
                ' gives True, more than one gives False, and exactly one gives True only when
                ' CodeRation is given and equal to it. Example: parameters 12 used only by Calcul
                ' 40 give True for CodeRation 40 and False for 41 or Nothing; if Calculs 40 and 41
                ' both use them, any CodeRation gives False.
                Dim listRations = (From source In dbcontext.Calcul _
        Where source.Code_evremex_recette_parametres = CodeParametres _
        And source.Code_user = CODE_TECHNICIEN_BASE _
        And source.Code_region_user = CODE_REGION_BASE _
        Select source.Code_calcul).ToList

                If listRations.Count > 1 Then
                    Return False
                Else
                    If listRations.Count = 1 Then
                        If Not IsNothing(CodeRation) Then
                            Dim codeRationCourante = listRations.First

                            If codeRationCourante = CodeRation Then
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Return True
                    End If
                End If
            End Using

        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Recupère la recette Mondial existant si elle existe déjà.
    ''' </summary>
    ''' <param name="code_atelier"></param>
    ''' <param name="code_eleveur"></param>
    ''' <param name="evremexRecetteX"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetRecetteExistant(code_atelier As Integer, code_eleveur As Integer, evremexRecetteX As MineralEvremex) As List(Of EvremexRecetteParametres) Implements IRecetteRepository.GetRecetteExistant
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Returns an empty list when no recette matches and Nothing when the query fails, so
        ' callers can tell an absent match from a failed lookup.
        Try
            Dim parametres As List(Of EvremexRecetteParametres)

            Using dbcontext As New Basesandeasy
                ' Joins parameters to their recette for this breeder and livestock unit, keeping
                ' only recettes with the same base as evremexRecetteX.
                parametres = (From source In dbcontext.EvremexRecetteParametres, sourceCM In dbcontext.EvremexRecette _
                          Where source.Code_atelier = code_atelier _
                                And source.Code_eleveur = code_eleveur _
                                And source.Code_user = CODE_TECHNICIEN_BASE _
                                And source.Code_region_user = CODE_REGION_BASE _
                                And sourceCM.Code_evremex_base = evremexRecetteX.Combinaison.Base.Code _
                                And sourceCM.Code_evremex_recette = source.Code_evremex_recette _
                                And sourceCM.Code_user = CODE_TECHNICIEN_BASE _
                                And sourceCM.Code_region_user = CODE_REGION_BASE _
                                Select source).ToList

            ' The filtering loop and the Return both stay inside the Using block because reading
            ' EvremexRecetteX lazily needs the context still open.
            Dim parametressFiltre As New List(Of EvremexRecetteParametres)

            ' The formule is compared in memory after the query, through the EvremexRecetteX
            ' link of each parameters row. Only rows whose recette has the same formule as
            ' evremexRecetteX are kept.
            For Each parametresX In parametres
                'Si la formule est identique, alors on garde les données.
                If parametresX.EvremexRecetteX.Code_evremex_formule = evremexRecetteX.Combinaison.Formule.CodeFormule Then
                    parametressFiltre.Add(parametresX)
                End If
            Next

            Return parametressFiltre
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Retourne le mineral correspondant avec tous ses champs
    ''' </summary>
    ''' <param name="codeMineral"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetElementById(codeMineral As Integer) As EvremexRecetteParametres Implements IRecetteRepository.GetElementById
        ' There is no entry log here; a missing row, two matching rows (SingleOrDefault throws)
        ' and any other failure all end in Nothing, with only the failures logged.
        Try
            Using db As New EvremexDataContext
                Dim element = db.EvremexRecetteParametres.Where(Function(source) _
                                                                        source.Code_evremex_recette_parametres = codeMineral _
                                                                        And source.Code_user = CODE_TECHNICIEN_BASE _
                                                                        And source.Code_region_user = CODE_REGION_BASE _
                                                                        ).SingleOrDefault()

                If Not IsNothing(element) Then
                    Return element
                End If
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Return Nothing
    End Function

    Public Function GetElementByFormule(code_evremex_base As Integer?, code_evremex_formule As Integer?) As MineralEvremex Implements IRecetteRepository.GetElementByFormule
        Return Nothing
    End Function

    ''' <summary>
    ''' Supprimer tous les nutriments de la base.
    ''' </summary>
    ''' <param name="recette"></param>
    ''' <remarks></remarks>
    Public Shared Function SupprimerNutriments(recette As MineralEvremex) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Deletes every nutrient row of recette.CodeParametre for the base user and region;
        ' DeleteAllOnSubmit loads the matching rows and SubmitChanges removes each one. No
        ' matching row still returns True, and failures are logged through ErrorWithoutMessage
        ' rather than ErrorMessage before False is returned.
        Try
            Using db As New EvremexDataContext
                db.EvremexRecetteparametresNutriment.DeleteAllOnSubmit((From el In db.EvremexRecetteparametresNutriment _
                                                                  Where el.Code_evremex_recette_parametres = recette.CodeParametre _
                                                                  And el.Code_user = CODE_TECHNICIEN_BASE _
                                                                  And el.Code_region_user = CODE_REGION_BASE _
                                                                  ))

                db.SubmitChanges()
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sauvegarde les nutriments.
    ''' </summary>
    ''' <param name="_parametresRecetteEnCours">Parametre récupérés des ingrédients sélectionées.</param>
    ''' <returns>False when the save failed.</returns>
    ''' <remarks></remarks>
    Public Shared Function SauvegarderNutriments(_parametresRecetteEnCours As MineralEvremex) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listNutriments As New List(Of EvremexRecetteParametresNutriment)

            ' No nutrient list means the stored nutrients are only cleared.
            If IsNothing(_parametresRecetteEnCours.Combinaison.ListeNutriments) Then
                Return SupprimerNutriments(_parametresRecetteEnCours)
            End If

            ' The deletion and the inserts share one transaction, so a failed insert keeps the
            ' old nutrients.
            Using db As New EvremexDataContext
                ' The connection is opened explicitly and its transaction assigned to
                ' db.Transaction, so both SubmitChanges calls below run on that one transaction
                ' instead of each using its own.
                db.Connection.Open()
                db.Transaction = db.Connection.BeginTransaction()
                db.EvremexRecetteparametresNutriment.DeleteAllOnSubmit((From el In db.EvremexRecetteparametresNutriment _
                                                                  Where el.Code_evremex_recette_parametres = _parametresRecetteEnCours.CodeParametre _
                                                                  And el.Code_user = CODE_TECHNICIEN_BASE _
                                                                  And el.Code_region_user = CODE_REGION_BASE _
                                                                  ))
                ' This first submit sends the deletes inside the open transaction; they become
                ' permanent only at Commit.
                db.SubmitChanges()

                ' Each entry of ListeNutriments becomes one new row keyed by CodeParametre and
                ' CodeNutriment. Example: a list of three nutrients replaces whatever was stored
                ' with exactly three rows, and an empty but non-Nothing list clears the stored
                ' nutrients inside the transaction.
                For Each source In _parametresRecetteEnCours.Combinaison.ListeNutriments
                    Dim nutrimentParamsX = New EvremexRecetteParametresNutriment _
                                                    With {
                                                        .Code_evremex_recette_parametres = _parametresRecetteEnCours.CodeParametre,
                                                        .Code_user = CODE_TECHNICIEN_BASE,
                                                        .Code_region_user = CODE_REGION_BASE,
                                                        .Code_nutriment = source.CodeNutriment,
                                                        .Valeur = source.Valeur,
                                                        .Statut = StatutEnregistrement.Ajoute
                                                    }

                    db.EvremexRecetteparametresNutriment.InsertOnSubmit(nutrimentParamsX)
                Next
                db.SubmitChanges()
                ' Commit is the last step; an exception before it skips the commit and reaches the
                ' catch, which returns False.
                db.Transaction.Commit()
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes Code and Nom from the parameters row and DateCreation from its linked recette, so the
    ''' context must still be open; .Value throws when the recette has no Date_creation. A Nothing
    ''' row maps to Nothing.
    ''' </summary>
    Private Function DbContextToModel(dbContext As EvremexRecetteParametres) As RecetteSnapshot
        Dim recette As RecetteSnapshot

        If Not IsNothing(dbContext) Then
            recette = New RecetteSnapshot With {.Code = dbContext.Code_evremex_recette_parametres, .Nom = dbContext.Nom, .DateCreation = dbContext.EvremexRecetteX.Date_creation.Value}
        Else
            recette = Nothing
        End If

        Return recette
    End Function

    ''' <summary>
    ''' Maps each row in turn, so the snapshot list keeps the input order and count; a Nothing list
    ''' gives Nothing, not an empty list.
    ''' </summary>
    Private Function DbContextToModel(dbcontext As List(Of EvremexRecetteParametres)) As List(Of RecetteSnapshot)
        Dim listRecette As List(Of RecetteSnapshot)

        If Not IsNothing(dbcontext) Then
            listRecette = New List(Of RecetteSnapshot)

            For Each parameteresX In dbcontext
                listRecette.Add(DbContextToModel(parameteresX))
            Next

        Else
            listRecette = Nothing
        End If

        Return listRecette
    End Function

    ''' <summary>
    ''' Copies only Code and Nom from the mix row; a Nothing row gives Nothing.
    ''' </summary>
    Private Function DbContextToModel(dbContext As EvremexMix) As Mix
        Dim mix As Mix


        If Not IsNothing(dbContext) Then
            mix = New Mix
            mix.Code = dbContext.Code_evremex_mix
            mix.Nom = dbContext.Nom
        Else
            mix = Nothing
        End If

        Return mix
    End Function

    ''' <summary>
    ''' Same one-to-one, order-keeping mapping for mixes; a Nothing list gives Nothing.
    ''' </summary>
    Private Function DbContextToModel(dbcontext As List(Of EvremexMix)) As List(Of Mix)
        Dim listMix As List(Of Mix)

        If Not IsNothing(dbcontext) Then
            listMix = New List(Of Mix)

            For Each precienteX In dbcontext
                listMix.Add(DbContextToModel(precienteX))
            Next

        Else
            listMix = Nothing
        End If

        Return listMix
    End Function

    Public Function GetListMixesById(codeRecette As Integer) As List(Of Mix) Implements IRecetteRepository.GetListMixesById
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using dbcontext As New EvremexDataContext
                ' Cross joins the recette with every mix row and keeps a mix whose code fills any
                ' of the three slots and whose Code_application_jalvelio matches the current
                ' application. Example: slots holding 5 and 7 give mixes 5 and 7, in no guaranteed
                ' order since there is no OrderBy. An unknown codeRecette gives an empty list, and
                ' an error gives Nothing.
                Dim precet = (From source In dbcontext.EvremexRecette, sourceMix In dbcontext.EvremexMix _
                              Where source.Code_evremex_recette = codeRecette _
                                            And source.Code_user = CODE_TECHNICIEN_BASE _
                                            And source.Code_region_user = CODE_REGION_BASE _
                                            And (source.Code_evremex_mix_1 = sourceMix.Code_evremex_mix _
                                                 Or source.Code_evremex_mix_2 = sourceMix.Code_evremex_mix _
                                                 Or source.Code_evremex_mix_3 = sourceMix.Code_evremex_mix) _
                                            And sourceMix.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                              Select sourceMix).ToList
                If Not IsNothing(precet) Then
                    Return DbContextToModel(precet)
                Else
                    Return Nothing
                End If
            End Using


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            Return Nothing
        End Try
    End Function

    Public Function IsConditionnementSupprimable(codeConditionnement As Integer) As Boolean Implements IRecetteRepository.IsConditionnementSupprimable
        Return False
    End Function

    Public Function IsTonnageSupprimable(code_evremex_tonnage_regional As Integer) As Boolean Implements IRecetteRepository.IsTonnageSupprimable
        Return False
    End Function

    'maj du prix calculer.
    Public Sub SauvegarderPrixCalculer(mineralEnCours As MineralEvremex) Implements IRecetteRepository.SauvegarderPrixCalculer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Stores mineralEnCours.Prix and stamps Date_calcul_prix with the local DateTime.Now, not
        ' with mineralEnCours.DateCalculPrix. When no row matches, SubmitChanges has nothing to
        ' write, and as a Sub it reports no outcome: failures are only logged.
        Try
            Using dbcontext As New EvremexDataContext
                Dim parametre = (From source In dbcontext.EvremexRecetteParametres _
                                       Where source.Code_evremex_recette_parametres = mineralEnCours.CodeParametre _
                                            And source.Code_user = CODE_TECHNICIEN_BASE _
                                            And source.Code_region_user = CODE_REGION_BASE _
                                       Select source).SingleOrDefault()

                If Not IsNothing(parametre) Then
                    parametre.Prix = mineralEnCours.Prix
                    parametre.Date_calcul_prix = DateTime.Now
                End If

                dbcontext.SubmitChanges()
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

End Class

End Namespace
