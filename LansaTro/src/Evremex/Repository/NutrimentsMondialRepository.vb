' Reads and writes nutrient values for formulas and bases of the current application, and nutrient
' values for recipe parameters, and converts the database rows into model nutrients. The
' constructor loads the nutriments, units and correspondence rows of regional module 1 once per
' instance. The read methods then look up names, display order and units in these cached lists by
' nutrient code, taking the first match. GetListNutriments and GetListBaseReference sort their
' results by the correspondence's display order. The two saving methods delete the matching rows
' and insert the new ones inside one transaction, and all write methods report success as a
' Boolean instead of throwing.
Imports LansaTro.Evremex.DAO

Namespace Evremex.Repository

''' <summary>
''' Each instance keeps its cached lists for its whole life, so reference data changed in the
''' database after construction is only seen by a new instance.
''' </summary>
Public Class NutrimentsMondialRepository
    Implements INutrimentsRepository
#Region "CONSTRUCTEUR"

    ''' <summary>
    ''' Each query cross-joins with the correspondence table filtered on module 1, so a nutriment or
    ''' unit used by several module-1 rows appears once per row; every lookup below stops at the
    ''' first match, so such repeats do not change results.
    ''' </summary>
    Public Sub New()
        Try
            ' ToList materialises all three lists before the context is disposed, so they stay
            ' readable after the Using block.
            Using db = New EvremexDataContext()
                _listeNutriments = (From source In db.Nutriment
                                        From sourceModule In db.NutrimentModuleRegional
                                        Where source.Code_nutriment = sourceModule.Code_nutriment _
                                            And sourceModule.Code_module_regional = 1
                                        Select source).ToList()

                _listeUnites = (From source In db.UniteMesure
                                        From sourceModule In db.NutrimentModuleRegional
                                        Where source.Code_unite_mesure = sourceModule.Code_unite_mesure _
                                            And sourceModule.Code_module_regional = 1
                                        Select source).ToList()

                _listeCorrespondance = (From source In db.NutrimentModuleRegional
                       Where source.Code_module_regional = 1
                       Select source).ToList()
            End Using
        Catch ex As Exception
            ' On failure the error is only logged: the fields stay Nothing, and the methods that
            ' loop over them rely on a successful load.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Nutriments of module 1, searched by Code_nutriment to supply NutrimentX and NomTraduction.
    ''' </summary>
    Private _listeNutriments As List(Of Nutriment)
    ''' <summary>
    ''' Units of module 1, matched on Code_unite_mesure to give GetListBaseReference its unit names.
    ''' </summary>
    Private _listeUnites As List(Of UniteMesure)
    ''' <summary>
    ''' Module-1 rows that link a nutriment to its unit and Ordre_affichage; used for sorting and
    ''' for the unit the conversions show.
    ''' </summary>
    Private _listeCorrespondance As List(Of NutrimentModuleRegional)

    ''' <summary>
    ''' Builds the nutrients of one formula on one base. Each stored row is copied into a
    ''' recipe-parameter object, given its cached nutriment and correspondence, then sorted by
    ''' display order and converted. A Nothing base gives an empty list without any query.
    ''' </summary>
    Public Function GetListNutriments(base As Model.Base, formule As Model.Formule) As System.Collections.Generic.List(Of Model.Nutriment) Implements INutrimentsRepository.GetListNutriments
        If IsNothing(base) Then
            Return New List(Of Model.Nutriment) 'renvoie une liste vide
        End If

        Dim listeDao As New List(Of EvremexRecetteParametresNutriment)
        Dim listeCodesNutriments As New List(Of Integer)
        Dim codeFormule = formule.CodeFormule
        Dim listeDaoFormule = GetListeNutriments(codeFormule, base.Code)

        For Each nutrimentFormule In listeDaoFormule
            Dim nutriment As New EvremexRecetteParametresNutriment()
            nutriment.Code_nutriment = nutrimentFormule.Code_nutriment
            nutriment.Valeur = nutrimentFormule.Valeur

            For i = 0 To _listeNutriments.Count - 1
                If _listeNutriments(i).Code_nutriment = nutrimentFormule.Code_nutriment Then
                    nutriment.NutrimentX = _listeNutriments(i)
                    Exit For
                End If
            Next i

            ' Every row needs a module-1 correspondence, because the sort and the conversion both
            ' read through NutrimentModuleRegionalX.
            For i = 0 To _listeCorrespondance.Count - 1
                If _listeCorrespondance(i).Code_nutriment = nutrimentFormule.Code_nutriment Then
                    nutriment.NutrimentModuleRegionalX = _listeCorrespondance(i)
                    Exit For
                End If
            Next i

            listeDao.Add(nutriment)
            listeCodesNutriments.Add(nutrimentFormule.Code_nutriment)
        Next nutrimentFormule

        'tri
        listeDao = (From x In listeDao Order By x.NutrimentModuleRegionalX.Ordre_affichage).ToList

        ' The conversion reads NutrimentX.NomTraduction, so each nutrient code here must also be
        ' present in the cached nutriments.
        Dim listeNutriments = DbContextToModel(listeDao)
        Return listeNutriments
    End Function


    ''' <summary>
    ''' Rows of one formula on one base for the current application; errors are logged and rethrown,
    ''' and GetListNutriments does not catch them, so they reach its caller.
    ''' </summary>
    Private Function GetListeNutriments(codeFormule As Integer, codeBase As Integer) As List(Of EvremexFormuleNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db = New EvremexDataContext()
                Return (From source In db.EvremexFormuleNutriment
                       Where source.Code_evremex_formule = codeFormule _
                       And source.Code_evremex_base = codeBase _
                       And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                       Select source).ToList
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads every formula row of the current application across all formulas and bases, attaches
    ''' the first matching correspondence, and converts the rows. On any error it logs and returns
    ''' Nothing rather than an empty list.
    ''' </summary>
    Public Function GetListeNutrimentsValeurs() As List(Of Model.Nutriment) Implements INutrimentsRepository.GetListeNutrimentsValeurs
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db = New EvremexDataContext()
                Dim liste = (From source In db.EvremexFormuleNutriment
                            Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                            Select source).ToList
                For Each nut In liste
                    For Each corresp In _listeCorrespondance
                        If nut.Code_nutriment = corresp.Code_nutriment Then
                            nut.NutrimentModuleRegionalX = corresp
                            Exit For
                        End If
                    Next corresp
                Next nut

                ' The conversion runs inside the Using block, while the data context that loaded
                ' the rows is still open.
                Return DbContextToModel(liste)

            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Function GetListeNutriments() As List(Of Nutriment) Implements INutrimentsRepository.GetListeNutriments
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Returns the cached list itself, not a copy, so changes made by the caller are seen
            ' by every later lookup in this instance.
            Return _listeNutriments
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a table of the values of formula 1: one entry per distinct nutriment, one column per
    ''' distinct base code in ascending order. For bases {3, 1} and nutriment 7 stored only on base
    ''' 3, the entry for 7 gets Valeurs = [Nothing, value on base 3].
    ''' </summary>
    Public Function GetListBaseReference() As List(Of Model.EvremexBaseReference) Implements INutrimentsRepository.GetListBaseReference
        Dim listeBaseReference As New List(Of Model.EvremexBaseReference)

        'charge les valeurs par défaut dans la BDD
        Using db = New EvremexDataContext()
            'partie charge

            Dim codeFormule = 1
            ' Errors from this query are not caught here and reach the caller.
            Dim listeNutriments = (GetListeNutriments(codeFormule))

            Dim listeCodesNutriments = (From source In listeNutriments Select source.Code_nutriment).Distinct.ToList
            Dim listeCodesBases = (From source In listeNutriments Select source.Code_evremex_base).Distinct.ToList
            ' Sorting fixes the column order, so for every nutriment Valeurs(k) belongs to the
            ' k-th smallest base code.
            listeCodesBases.Sort()
            For Each codeNutriment In listeCodesNutriments
                Dim baseReference As New Model.EvremexBaseReference
                baseReference.Code_nutriment = codeNutriment
                baseReference.Valeurs = New List(Of Single?)
                For i = 0 To _listeNutriments.Count - 1
                    If _listeNutriments(i).Code_nutriment = codeNutriment Then
                        baseReference.NomNutriment = _listeNutriments(i).NomTraduction
                        Exit For
                    End If
                Next i

                ' The first module-1 correspondence gives both the display order and, through its
                ' unit code, the unit name; a nutriment without one keeps an unset order and no
                ' unit.
                For i = 0 To _listeCorrespondance.Count - 1
                    If _listeCorrespondance(i).Code_nutriment = codeNutriment Then
                        baseReference.OrdreAffichage = _listeCorrespondance(i).Ordre_affichage
                        For j = 0 To _listeUnites.Count - 1
                            If _listeCorrespondance(i).Code_unite_mesure = _listeUnites(j).Code_unite_mesure Then
                                baseReference.Unite = _listeUnites(j).NomTraduction
                                Exit For
                            End If
                        Next j

                        Exit For
                    End If
                Next i

                For j = 0 To listeCodesBases.Count - 1
                    ' codeBase holds the column index, not a base code; the code itself is
                    ' listeCodesBases(codeBase).
                    Dim codeBase = j
                    Dim element As EvremexFormuleNutriment = Nothing
                    ' Linear scan of all rows for each nutriment and base pair; the first row
                    ' matching both codes is used.
                    For Each dao As EvremexFormuleNutriment In listeNutriments
                        If dao.Code_evremex_base = listeCodesBases(codeBase) _
                        And dao.Code_nutriment = codeNutriment Then
                            element = dao
                            Exit For
                        End If
                    Next

                    If IsNothing(element) Then
                        ' Adding Nothing keeps the list length equal to the number of bases, so
                        ' later values stay under their own base.
                        baseReference.Valeurs.Add(Nothing) 'valeur vide pas encore saisie
                    Else
                        baseReference.Valeurs.Add(element.Valeur)
                    End If

                Next

                listeBaseReference.Add(baseReference)
            Next

            ' If the sort fails, the exception is swallowed and the table is returned unsorted.
            Try
                listeBaseReference = (From x In listeBaseReference Order By x.OrdreAffichage).ToList
            Catch ex As Exception

            End Try

        End Using

        Return listeBaseReference
    End Function


    ''' <summary>
    ''' Rows of one formula across every base of the current application; errors are logged and
    ''' rethrown.
    ''' </summary>
    Public Function GetListeNutriments(codeFormule As Integer) As List(Of EvremexFormuleNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db = New EvremexDataContext()
                Return (From source In db.EvremexFormuleNutriment
                       Where source.Code_evremex_formule = codeFormule _
                        And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                       Select source).ToList
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Shared and independent of the cached lists: deletes the recipe-parameter rows of
    ''' codeParametres that belong to the base technician and region codes. When no row matches it
    ''' still returns True; only an exception gives False, after logging.
    ''' </summary>
    Public Shared Function SupprimerNutriments(codeParametres As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db = New EvremexDataContext()
                Dim listeSupprimer = (From source In db.EvremexRecetteparametresNutriment
                           Where source.Code_evremex_recette_parametres = codeParametres _
                           And source.Code_user = CODE_TECHNICIEN_BASE _
                           And source.Code_region_user = CODE_REGION_BASE
                           Select source).ToList

                db.EvremexRecetteparametresNutriment.DeleteAllOnSubmit(listeSupprimer)
                db.SubmitChanges()

                Return True
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    Public Function SauvegarderNutriments(mineralEvremex As Model.MineralEvremex) As Boolean Implements INutrimentsRepository.SauvegarderNutriments
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db = New EvremexDataContext()
                ' The delete and the inserts below share one transaction, so a failed insert
                ' keeps the old rows and False is returned.
                db.Connection.Open()
                db.Transaction = db.Connection.BeginTransaction()
                ' The delete is submitted before any insert is queued, so inside the transaction
                ' the old rows are gone when the new ones are written.
                db.EvremexRecetteparametresNutriment.DeleteAllOnSubmit(From source In db.EvremexRecetteparametresNutriment
                           Where source.Code_evremex_recette_parametres = mineralEvremex.CodeParametre _
                           And source.Code_user = CODE_TECHNICIEN_BASE _
                           And source.Code_region_user = CODE_REGION_BASE
                           Select source)
                db.SubmitChanges()

                For Each nutriment In mineralEvremex.Combinaison.ListeNutriments
                    ' Nutriments without a value get no row, so clearing a value removes that
                    ' nutriment from the saved parameters.
                    If Not IsNothing(nutriment.Valeur) Then
                        Dim daoNutriment As New EvremexRecetteParametresNutriment
                        daoNutriment.Code_evremex_recette_parametres = mineralEvremex.CodeParametre
                        daoNutriment.Code_nutriment = nutriment.CodeNutriment
                        daoNutriment.Code_user = Declarations.CODE_TECHNICIEN_BASE
                        daoNutriment.Code_region_user = Declarations.CODE_REGION_BASE
                        daoNutriment.Statut = Model.Enum.Statut.congele 'pour le moment : statut gelé sur le serveur
                        daoNutriment.Valeur = nutriment.Valeur
                        db.EvremexRecetteparametresNutriment.InsertOnSubmit(daoNutriment)
                    End If
                Next

                'enregistre la liste totale des données
                db.SubmitChanges()
                ' Commit is reached only after both submits succeed, and True is returned only
                ' after the commit.
                db.Transaction.Commit()
                Return True
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces every row of the current application in one transaction: the delete first, then
    ''' all inserts. If the inserts fail, the old rows stay and False is returned.
    ''' </summary>
    Friend Function EnregistreListeNutriments(listeLignesFichier As List(Of EvremexLigne)) As Boolean Implements INutrimentsRepository.EnregistreListeNutriments
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db = New EvremexDataContext()
                'supprime tous les nutriments
                Dim listeSupprimer = (From source In db.EvremexFormuleNutriment
                           Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                           Select source).ToList

                ' The delete and the inserts below share one transaction, so a failed insert
                ' keeps the old rows.
                db.Connection.Open()
                db.Transaction = db.Connection.BeginTransaction()
                ' The rows to delete were read before the transaction began; the delete itself is
                ' submitted inside it.
                db.EvremexFormuleNutriment.DeleteAllOnSubmit(listeSupprimer)
                db.SubmitChanges()



                'ajoute tous les nutriments de chaque ligne
                For Each ligne In listeLignesFichier
                    For Each nutriment In ligne.ListeNutriments
                        ' Only Nothing entries are skipped; a nutriment whose Valeur is Nothing is
                        ' still inserted, unlike in SauvegarderNutriments.
                        If Not IsNothing(nutriment) Then
                            Dim daoNutriment As New EvremexFormuleNutriment
                            ' Each row takes its base and formula from the file line, so one line
                            ' yields one row per non-Nothing nutriment.
                            daoNutriment.Code_evremex_base = ligne.Base.Code
                            daoNutriment.Code_evremex_formule = ligne.Formule.CodeFormule
                            daoNutriment.Code_nutriment = nutriment.CodeNutriment
                            daoNutriment.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                            daoNutriment.Valeur = nutriment.Valeur
                            daoNutriment.Statut = Model.Enum.Statut.congele
                            db.EvremexFormuleNutriment.InsertOnSubmit(daoNutriment)
                        End If
                    Next nutriment
                Next ligne

                'enregistre la liste totale des nutriments
                db.SubmitChanges()
                db.Transaction.Commit()
                Return True
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts one recipe-parameter row. NutrimentX and NutrimentModuleRegionalX with its unit
    ''' must be set, as GetListNutriments does. A Nothing row gives Nothing.
    ''' </summary>
    Private Function DbContextToModel(dbContext As EvremexRecetteParametresNutriment) As Model.Nutriment
        If Not IsNothing(dbContext) Then
            Return New Model.Nutriment With {
                .CodeNutriment = dbContext.Code_nutriment,
                .Nom = dbContext.NutrimentX.NomTraduction,
                .Valeur = dbContext.Valeur,
                .NomUnite = dbContext.NutrimentModuleRegionalX.Unite_mesureX.NomTraduction,
                .OrdreAffichage = dbContext.NutrimentModuleRegionalX.Ordre_affichage}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts the elements in order and keeps Nothing elements as Nothing entries, so the output
    ''' has the same length as the input; a Nothing list gives Nothing.
    ''' </summary>
    Private Function DbContextToModel(dbcontext As List(Of EvremexRecetteParametresNutriment)) As List(Of Model.Nutriment)
        If Not IsNothing(dbcontext) Then
            Dim liste As New List(Of Model.Nutriment)
            For Each element In dbcontext
                liste.Add(DbContextToModel(element))
            Next element
            Return liste
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same mapping for formula rows, with CodeBase and CodeFormule added. This class sets only the
    ''' correspondence on these rows, so NutrimentX must already be available from the row.
    ''' </summary>
    Private Function DbContextToModel(dbContext As EvremexFormuleNutriment) As Model.Nutriment
        If Not IsNothing(dbContext) Then
            Return New Model.Nutriment With {
                .CodeNutriment = dbContext.Code_nutriment,
                .CodeBase = dbContext.Code_evremex_base,
                .CodeFormule = dbContext.Code_evremex_formule,
                .Nom = dbContext.NutrimentX.NomTraduction,
                .Valeur = dbContext.Valeur,
                .NomUnite = dbContext.NutrimentModuleRegionalX.Unite_mesureX.NomTraduction,
                .OrdreAffichage = dbContext.NutrimentModuleRegionalX.Ordre_affichage}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' List counterpart for formula rows, with the same order, length and Nothing handling as the
    ''' recipe-parameter overload.
    ''' </summary>
    Private Function DbContextToModel(dbcontext As List(Of EvremexFormuleNutriment)) As List(Of Model.Nutriment)
        If Not IsNothing(dbcontext) Then
            Dim liste As New List(Of Model.Nutriment)
            For Each element In dbcontext
                liste.Add(DbContextToModel(element))
            Next element
            Return liste
        End If
        Return Nothing
    End Function
End Class
End Namespace
