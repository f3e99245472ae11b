' Manages a single Evremex recette being created or edited, and reads the reference lists it is
' built from. Two copies of the recette are kept: a working copy that the screen edits and a
' source copy that holds the baseline and is the object handed to the data context.
' CreateNewRecette or OpenRecette must run before any instance method that reads the working copy,
' because the constructor leaves it unset. The mix lists cascade: list 2 depends on the first
' chosen mix and list 3 depends on the first two. Saving writes the recette first and then
' rewrites its nutrient rows.
Imports System.Reflection

Public Class EvremexRecetteViewModel
    ''' <summary>
    ''' Working copy that the caller edits. It stays Nothing until CreateNewRecette or OpenRecette
    ''' assigns it.
    ''' </summary>
    Private _recetteEnCours As EvremexRecette
    ''' <summary>
    ''' Baseline copy. ModificationApportee compares the working copy against it, and saves pass it
    ''' to the data context.
    ''' </summary>
    Private _recetteSource As New EvremexRecette
    ''' <summary>
    ''' Built with the atelier code given to the constructor, so all mix, presentation and nutrient
    ''' lookups are scoped to that atelier.
    ''' </summary>
    Private _mixViewModel As EvremexMixViewModel
    Public Sub New(ByVal codeAtelier As Integer)
        Me._mixViewModel = New EvremexMixViewModel(codeAtelier)
    End Sub
    Public Property RecetteEnCours As EvremexRecette
        Get
            Return Me._recetteEnCours
        End Get
        Set(value As EvremexRecette)
            Me._recetteEnCours = value
        End Set
    End Property
    Public Shared Function GetListeElements(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer) As List(Of EvremexRecette)
        Dim result As List(Of EvremexRecette)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            ' Keeps only the rows for this eleveur and atelier that also carry the base technician
            ' and region codes.
            result = (From source In db.EvremexRecette
                            Where (source.Code_eleveur = codeEleveur And _
                                   source.Code_atelier = codeAtelier And _
                                   source.Code_user = CODE_TECHNICIEN_BASE And _
                                   source.Code_region_user = CODE_REGION_BASE)
                            Select source Order By source.Code_evremex_recette).ToList
            ' Fills Nom on every loaded recette from RenvoieNomMix after the query has run.
            For Each i In result
                i.Nom = i.RenvoieNomMix()
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            ' On any failure the caller receives Nothing rather than an empty list, so callers
            ' must test for Nothing.
            result = Nothing
        End Try
        Return result
    End Function

    Public Shared Function GetListeUsine() As List(Of EvremexUsine)
        Dim result As List(Of EvremexUsine)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            result = (From source In db.EvremexUsine
                            Select source Order By source.Nom).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            result = Nothing
        End Try
        Return result
    End Function
    Public Shared Function GetListePresentation() As List(Of EvremexPresentation)
        Dim result As List(Of EvremexPresentation)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim resultTemp = (From source In db.EvremexPresentation
                            Where source.Affiche
                            Select source Order By source.Nom).ToList
            ' The database sorts by Nom, then this second sort runs in memory by NomTraduction.
            ' Enumerable.OrderBy is stable, so two items with the same translated name keep their
            ' Nom order.
            result = resultTemp.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            result = Nothing
        End Try
        Return result
    End Function
    Public Shared Function GetListeConditionnement() As List(Of EvremexConditionnement)
        Dim result As List(Of EvremexConditionnement)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim resultTemp = (From source In db.EvremexConditionnement
                            Where source.Affiche
                            Select source Order By source.Nom).ToList
            ' Uses the same two-step ordering as GetListePresentation: first by Nom in the query,
            ' then a stable in-memory sort by NomTraduction.
            result = resultTemp.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            result = Nothing
        End Try
        Return result
    End Function
    Public Shared Function GetListeBase() As List(Of EvremexBase)
        Dim result As List(Of EvremexBase)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            result = (From source In db.EvremexBase
                        Select source Order By source.Ordre_affichage).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            result = Nothing
        End Try
        Return result
    End Function
    Public Function GetListeMix1() As List(Of EvremexMix)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Return _mixViewModel.GetListMix1
    End Function
    Public Function GetListeMix2() As List(Of EvremexMix)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns an empty list, not Nothing, while no first mix is chosen, so a bound list simply
        ' shows nothing.
        If IsNothing(Me._recetteEnCours.EvremexMix1X) Then Return New List(Of EvremexMix)
        Return Me._mixViewModel.GetListMix2(_recetteEnCours.EvremexMix1X.Code_evremex_mix)
    End Function
    Public Function GetListeMix3() As List(Of EvremexMix)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Both the first and the second mix must be chosen. If either is missing, an empty list is
        ' returned.
        If IsNothing(Me._recetteEnCours.EvremexMix1X) Or IsNothing(Me._recetteEnCours.EvremexMix2X) Then Return New List(Of EvremexMix)
        Return Me._mixViewModel.GetListMix3(_recetteEnCours.EvremexMix1X.Code_evremex_mix, _recetteEnCours.EvremexMix2X.Code_evremex_mix)
    End Function

    Public Function CreateNewRecette(ByVal eleveur As Eleveur, ByVal atelier As Atelier) As EvremexRecette
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Both copies receive the same codes and the same Eleveur and Atelier objects. A new
        ' recette therefore starts identical to its baseline.
        Me._recetteEnCours = New EvremexRecette
        Me._recetteSource = New EvremexRecette
        Me._recetteEnCours.Code_eleveur = eleveur.Code_eleveur
        Me._recetteSource.Code_eleveur = eleveur.Code_eleveur
        Me._recetteEnCours.Code_atelier = atelier.Code_atelier
        Me._recetteSource.Code_atelier = atelier.Code_atelier
        Me._recetteEnCours.AtelierX = atelier
        Me._recetteSource.AtelierX = atelier
        Me._recetteEnCours.EleveurX = eleveur
        Me._recetteSource.EleveurX = eleveur
        Return Me._recetteEnCours

    End Function
    Public Function OpenRecette(ByVal recetteChoisi As EvremexRecette) As EvremexRecette
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Me._recetteEnCours = New EvremexRecette
        ' The source is the caller's own object, and the working copy is its Clone, so edits do
        ' not reach the source until a save copies them over.
        Me._recetteSource = recetteChoisi
        Me._recetteEnCours = Me._recetteSource.Clone
        ' Prix and the animal count are recomputed on both copies, so the two start from the same
        ' derived values.
        Me._recetteSource.Prix = Me._recetteSource.RenvoiePrix
        Me._recetteEnCours.Prix = Me._recetteEnCours.RenvoiePrix
        Me._recetteSource.RenvoieNbAnimaux()
        Me._recetteEnCours.RenvoieNbAnimaux()
        Return Me._recetteEnCours
    End Function
    Public Function GetPresentation() As List(Of EvremexPresentation)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim res As List(Of EvremexPresentation)
        res = Me._mixViewModel.GetPresentations(Me._recetteEnCours.EvremexBaseX, Me._recetteEnCours.EvremexMix1X, Me._recetteEnCours.EvremexMix2X, Me._recetteEnCours.EvremexMix3X)
        ' The presentation is chosen automatically only when exactly one fits. With zero or
        ' several, the current choice is left unchanged.
        If res.Count = 1 Then Me._recetteEnCours.EvremexPresentationX = res.FirstOrDefault
        Return res
    End Function
    Public Function GetListeNutriments() As List(Of EvremexRecetteNutriment)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Replaces the nutrient list with one computed from the current base and mixes, discarding
        ' any values loaded earlier.
        Me._recetteEnCours.ListeNutriments = Me._mixViewModel.GetListeNutriments(Me._recetteEnCours.EvremexBaseX, Me._recetteEnCours.EvremexMix1X, Me._recetteEnCours.EvremexMix2X, Me._recetteEnCours.EvremexMix3X)
        Return Me._recetteEnCours.ListeNutriments
    End Function

    Public Function ChargerListeNutriments() As List(Of EvremexRecetteNutriment)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim res = (From source In db.EvremexRecetteNutriment
                       Where source.Code_evremex_recette = _recetteEnCours.Code_evremex_recette And _
                       source.Code_user = CODE_TECHNICIEN_BASE And _
                       source.Code_region_user = CODE_REGION_BASE
                       Select source).ToList
        ' The rows are sorted by the nutrient's translated name and stored on the source. The
        ' working copy gets a separate clone of that list, so edits leave the baseline intact.
        Me._recetteSource.ListeNutriments = res.OrderBy(Function(x) x.NutrimentX.NomTraduction).ToList
        Me._recetteEnCours.ListeNutriments = CloneListe(Of EvremexRecetteNutriment)(Me._recetteSource.ListeNutriments)

        Return _recetteEnCours.ListeNutriments
    End Function
    Public Function AjouterElement() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Nothing is written and False is returned when the working copy fails validation.
        If Me._recetteEnCours.Valider Then
            ' The recette code is set before the insert because SauvegarderNutriments copies
            ' Code_evremex_recette into each nutrient row.
            Me._recetteEnCours.SetCodeRecette()
            Me._recetteEnCours.Code_user = CODE_TECHNICIEN_BASE
            Me._recetteEnCours.Code_region_user = CODE_REGION_BASE
            Me._recetteEnCours.Date_creation = Date.Now
            Me._recetteEnCours.Statut = StatutEnregistrement.Ajoute
            ' Values are copied onto the source, and the source is the object queued for insert.
            ' The working copy itself is never handed to the data context.
            Me._recetteSource.CopyFrom(Me._recetteEnCours)
            db.EvremexRecette.InsertOnSubmit(Me._recetteSource)
            Try
                db.SubmitChanges()
                ' SauvegarderNutriments catches its own errors, so a failure while saving
                ' nutrients still leads to True here.
                SauvegarderNutriments()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                ' Pending inserts and deletes are dropped so that a later SubmitChanges does not
                ' retry this failed recette. The method then returns False.
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function
    Public Function ModifierElement() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If Me._recetteEnCours.Valider Then
            Me._recetteEnCours.Statut = StatutEnregistrement.AModifier
            ' The edited values are copied onto the source, which is the object obtained through
            ' OpenRecette, so SubmitChanges can send them.
            Me._recetteSource.CopyFrom(Me._recetteEnCours)
            Try
                db.SubmitChanges()
                SauvegarderNutriments()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function
    Public Shared Function SupprimerElement(ByVal recette As EvremexRecette, Optional ByVal silence As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim res As Boolean = False
        Try
            ' Nutrient rows are deleted and submitted first. If that step fails, the recette row
            ' is left untouched and False is returned.
            If SupprimerNutriments(recette) Then
                db.EvremexRecette.DeleteOnSubmit(recette)
                db.SubmitChanges()
                ' Passing silence as True suppresses the confirmation message box, for example
                ' during bulk deletes.
                If Not silence Then MsgBox(Traduire("Suppression effectuée."))
                Return True
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function
    Private Shared Function SupprimerNutriments(ByVal recette As EvremexRecette) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            ' Matches rows on the recette's code, user and region, the same three keys that
            ' SauvegarderNutriments writes.
            db.EvremexRecetteNutriment.DeleteAllOnSubmit(From el In db.EvremexRecetteNutriment Where el.Code_evremex_recette = recette.Code_evremex_recette And el.Code_user = recette.Code_user And el.Code_region_user = recette.Code_region_user)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
    Private Sub SauvegarderNutriments()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            ' The result of the delete is ignored, so the method tries to insert the new rows even
            ' if the delete failed.
            SupprimerNutriments(Me._recetteEnCours)
            Dim nutriment As EvremexRecetteNutriment
            Dim listNutriment As New List(Of EvremexRecetteNutriment)
            ' When the list is Nothing the method exits here, after the old rows have already been
            ' deleted and submitted. The recette is then left with no nutrient rows.
            If IsNothing(Me._recetteEnCours.ListeNutriments) Then Exit Sub
            For Each nutriment In Me._recetteEnCours.ListeNutriments
                ' Fresh entity objects are built from the listed values, because the listed items
                ' may be clones of rows already known to the data context.
                Dim nutrimentToAdd = New EvremexRecetteNutriment() With {.Code_evremex_recette = Me._recetteEnCours.Code_evremex_recette, .Code_user = Me._recetteEnCours.Code_user, .Code_region_user = Me._recetteEnCours.Code_region_user, .Code_nutriment = nutriment.Code_nutriment, .Valeur = nutriment.Valeur, .Statut = StatutEnregistrement.Ajoute}
                db.EvremexRecetteNutriment.InsertOnSubmit(nutrimentToAdd)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            DiscardInsertsAndDeletes()
        End Try
    End Sub
    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns True as soon as the working copy differs from the baseline according to EstEgal.
        Return Not Me._recetteEnCours.EstEgal(Me._recetteSource)
    End Function
    Public Function Valider() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Delegates to the working copy's own validation. This is the same check that
        ' AjouterElement and ModifierElement run before writing.
        Return Me._recetteEnCours.Valider
    End Function


End Class
