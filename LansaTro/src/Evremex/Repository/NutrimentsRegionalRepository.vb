' Caches the nutrients, measurement units and nutrient-to-module correspondence rows of regional
' module 8 when the repository is built, and uses that cache for names, units and display order.
' Regional nutrient values are read from EvremexFormuleRegionalNutriment, always for the base
' region and the current application, and then filtered by formula and optionally by base. Recipe
' parameter nutrients are written to EvremexRecetteparametresNutriment by deleting a recipe's rows
' and inserting new ones. A file import replaces all regional values for the scope. The
' DbContextToModel overloads turn both row types into Model.Nutriment objects.
Imports System.Data.SqlServerCe
Imports System.Windows
Imports Newtonsoft.Json
Imports LansaTro.Evremex.DAO
Imports System.Linq
Imports LansaTro.Evremex.Model
Imports System.Reflection


Namespace Evremex.Repository
    Public Class NutrimentsRegionalRepository
        Implements INutrimentsRepository

#Region "Attributs"
        ''' <summary>
        ''' Nutrients linked to module 8, filled once by the constructor. The lookups below take the
        ''' first entry whose code matches.
        ''' </summary>
        Private _listeNutriments As List(Of Nutriment)
        ''' <summary>
        ''' Measurement units referenced by module 8 correspondence rows. Used only to resolve unit
        ''' names in GetListBaseReference.
        ''' </summary>
        Private _listeUnites As List(Of UniteMesure)
        ''' <summary>
        ''' Module 8 correspondence rows. They supply each nutrient's display order and unit code.
        ''' </summary>
        Private _listeCorrespondance As List(Of NutrimentModuleRegional)
#End Region

        Public Sub New()
            Try
                Using db As New EvremexDataContext
                    ' The cross join keeps one Nutriment per matching correspondence row, so a
                    ' nutrient linked to module 8 more than once appears more than once. The
                    ' linear lookups stop at the first copy.
                    Me._listeNutriments = (From source In db.Nutriment
                              From sourceModule In db.NutrimentModuleRegional
                              Where _
                                  source.Code_nutriment = sourceModule.Code_nutriment _
                                  And sourceModule.Code_module_regional = 8
                              Select source).ToList
                    ' A unit shared by several module 8 nutrients is likewise listed once per
                    ' correspondence row.
                    Me._listeUnites = (From source In db.UniteMesure
                              From sourceModule In db.NutrimentModuleRegional
                              Where _
                                  source.Code_unite_mesure = sourceModule.Code_unite_mesure _
                                  And sourceModule.Code_module_regional = 8
                              Select source).ToList
                    Me._listeCorrespondance = (From source In db.NutrimentModuleRegional
                                        Where _
                                            source.Code_module_regional = 8
                                        Select source).ToList
                End Using

            Catch ex As Exception
                ' On a failure the error is logged and any field not yet assigned stays Nothing.
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the recipe-parameter view of one formula and base. Regional values are wrapped in
        ''' EvremexRecetteParametresNutriment rows so that the recipe-parameter DbContextToModel
        ''' overload can map them.
        ''' </summary>
        Public Function GetListNutriments(ByVal base As Model.Base, ByVal formule As Formule) As List(Of Model.Nutriment) Implements INutrimentsRepository.GetListNutriments
            ' A missing base or formula gives an empty list rather than Nothing.
            If IsNothing(base) Or IsNothing(formule) Then
                Return New List(Of Model.Nutriment)
            End If
            Dim listeNutrimentsDAO As New List(Of EvremexRecetteParametresNutriment)
            Dim listeCodesNutriments As New List(Of Integer)

            Dim codeFormule = formule.CodeFormule

            ' Uses the private overload that also filters by base code.
            Dim listeNutrimentsParam = Me.GetListeNutriments(codeFormule, base.Code)
            For Each nutriment In listeNutrimentsParam
                Dim nutrimentDAO As New EvremexRecetteParametresNutriment

                nutrimentDAO.Code_nutriment = nutriment.Code_nutriment
                nutrimentDAO.Valeur = nutriment.Valeur
                ' The nutrient entity is attached by hand from the cache. When no cached nutrient
                ' has this code, NutrimentX stays unset.
                For i As Integer = 0 To Me._listeNutriments.Count - 1
                    If Me._listeNutriments(i).Code_nutriment = nutriment.Code_nutriment Then
                        nutrimentDAO.NutrimentX = Me._listeNutriments(i)
                        Exit For
                    End If
                Next
                ' The correspondence row is attached the same way. It supplies the display order
                ' for the sort below and the unit and order for the mapping.
                For i As Integer = 0 To Me._listeCorrespondance.Count - 1
                    If Me._listeCorrespondance(i).Code_nutriment = nutriment.Code_nutriment Then
                        nutrimentDAO.NutrimentModuleRegionalX = Me._listeCorrespondance(i)
                        Exit For
                    End If
                Next
                listeNutrimentsDAO.Add(nutrimentDAO)
                listeCodesNutriments.Add(nutriment.Code_nutriment)
            Next

            ' Sorting reads NutrimentModuleRegionalX on every row, so each nutrient code returned
            ' for the formula is expected to have a module 8 correspondence.
            listeNutrimentsDAO = (From x In listeNutrimentsDAO
                            Order By x.NutrimentModuleRegionalX.Ordre_affichage).ToList
            ' The mapping also reads NutrimentX and the correspondence's Unite_mesureX on each
            ' row.
            Return Me.DbContextToModel(listeNutrimentsDAO)
        End Function

        Private Function GetListeNutriments(ByVal codeFormule As Integer, ByVal codeBase As Integer) As List(Of EvremexFormuleRegionalNutriment)
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Using db As New EvremexDataContext
                    ' Formula, base, base region and application must all match. A formula with no
                    ' values for this base gives an empty list, and a query failure also gives an empty list.
                    Dim listeNutriments As List(Of EvremexFormuleRegionalNutriment) = (From source In db.EvremexFormuleRegionalNutriment
                                                                                Where source.Code_evremex_formule_regional = codeFormule _
                                                                                    And source.Code_evremex_base_regional = codeBase _
                                                                                    And source.Code_region = Declarations.CODE_REGION_BASE _
                                                                                    And source.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application
                                                                                Select source).ToList
                    Return listeNutriments
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return New List(Of EvremexFormuleRegionalNutriment)
            End Try
        End Function

        ''' <summary>
        ''' Builds a table with one entry per nutrient and one value slot per base, from the rows
        ''' stored under formula code 0. Nutrients with no value in any base are dropped, and the
        ''' rest are ordered by display order.
        ''' </summary>
        Public Function GetListBaseReference() As List(Of Model.EvremexBaseReference) Implements INutrimentsRepository.GetListBaseReference
            Dim listeBaseReference As New List(Of Model.EvremexBaseReference)
            Using db As New EvremexDataContext
                Dim codeFormule As Integer = 0
                ' Calls the public overload, which ignores the base, so rows of every base for
                ' formula 0 are returned.
                Dim listeNutriments As List(Of EvremexFormuleRegionalNutriment) = Me.GetListeNutriments(codeFormule)

                Dim listeCodesNutriments As List(Of Integer) = (From source In listeNutriments Select source.Code_nutriment).Distinct.ToList
                ' The distinct base codes, sorted ascending, set the column order shared by every
                ' entry's Valeurs list.
                Dim listeCodeBases As List(Of Integer) = (From source In listeNutriments Select source.Code_evremex_base_regional).Distinct.ToList
                listeCodeBases.Sort()
                For Each codeNutriment In listeCodesNutriments
                    Dim baseForm As New Model.EvremexBaseReference
                    baseForm.Code_nutriment = codeNutriment
                    baseForm.Valeurs = New List(Of Single?)
                    ' The name comes from the first cached nutrient with this code. It is left
                    ' empty when the nutrient is not in module 8.
                    For i As Integer = 0 To Me._listeNutriments.Count - 1
                        If Me._listeNutriments(i).Code_nutriment = codeNutriment Then
                            baseForm.NomNutriment = Me._listeNutriments(i).NomTraduction
                            Exit For
                        End If
                    Next
                    ' The order and unit come from the first correspondence row for the nutrient.
                    ' The unit name is looked up through that row's unit code.
                    For i As Integer = 0 To Me._listeCorrespondance.Count - 1
                        If Me._listeCorrespondance(i).Code_nutriment = codeNutriment Then
                            baseForm.OrdreAffichage = Me._listeCorrespondance(i).Ordre_affichage
                            For j As Integer = 0 To Me._listeUnites.Count - 1
                                If Me._listeCorrespondance(i).Code_unite_mesure = Me._listeUnites(j).Code_unite_mesure Then
                                    baseForm.Unite = Me._listeUnites(j).NomTraduction
                                    Exit For
                                End If
                            Next
                            Exit For
                        End If
                    Next
                    ' Position i maps to listeCodeBases(i). For example, rows for bases 3 and 1
                    ' give the columns [1, 3], and a nutrient with a row only for base 3 gets
                    ' Valeurs [Nothing, value].
                    For i As Integer = 0 To listeCodeBases.Count - 1
                        Dim codeBase As Integer = i

                        Dim element As EvremexFormuleRegionalNutriment = Nothing
                        For Each source In listeNutriments
                            If source.Code_evremex_base_regional = listeCodeBases(codeBase) And source.Code_nutriment = codeNutriment Then
                                element = source
                                Exit For
                            End If
                        Next
                        ' A missing row and a row whose Valeur is Nothing both leave an empty
                        ' slot.
                        If IsNothing(element) Then
                            baseForm.Valeurs.Add(Nothing)
                        Else
                            baseForm.Valeurs.Add(element.Valeur)
                        End If
                    Next
                    ' The entry is kept only if at least one slot holds a value.
                    Dim listeNonNothing As Boolean = False
                    For Each element In baseForm.Valeurs
                        If Not IsNothing(element) Then
                            listeNonNothing = True
                        End If
                    Next
                    If listeNonNothing Then
                        listeBaseReference.Add(baseForm)
                    End If
                Next
                ' If sorting throws, the exception is ignored and the entries stay in
                ' nutrient-code discovery order.
                Try
                    listeBaseReference = (From x In listeBaseReference Order By x.OrdreAffichage).ToList
                Catch ex As Exception

                End Try
            End Using

            Return listeBaseReference
        End Function

        ''' <summary>
        ''' Returns the cached list instance itself, so changes made by a caller alter the
        ''' repository's cache. It is Nothing when the constructor failed to load it.
        ''' </summary>
        Public Function GetListeNutriments() As List(Of Nutriment) Implements INutrimentsRepository.GetListeNutriments
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Return Me._listeNutriments
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns every regional nutrient value of the base region and current application, across
        ''' all formulas and bases, with the correspondence attached for unit and order. It gives
        ''' Nothing on failure, unlike the filtered queries, which give empty lists.
        ''' </summary>
        Public Function GetListeNutrimentsValeurs() As List(Of Model.Nutriment) Implements INutrimentsRepository.GetListeNutrimentsValeurs
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim dbList As List(Of EvremexFormuleRegionalNutriment)

                Using db As New EvremexDataContext
                    dbList = (From source In db.EvremexFormuleRegionalNutriment
                                            Where source.Code_region = Declarations.CODE_REGION_BASE _
                                                 And source.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application
                                            Select source).ToList
                    ' Each row gets the first matching correspondence from the cache. Rows for
                    ' nutrients outside module 8 keep none, and their unit and order stay unset in
                    ' the mapping.
                    For Each formule In dbList
                        For Each nutriment In Me._listeCorrespondance
                            If formule.Code_nutriment = nutriment.Code_nutriment Then
                                formule.NutrimentModuleRegionalX = nutriment
                                Exit For
                            End If
                        Next
                    Next
                    ' The mapping runs inside the Using block, while the context that loaded the
                    ' rows is still open, and it reads each row's NutrimentX.
                    Return Me.DbContextToModel(dbList)
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same filter as the private overload but without the base code, so values for every base
        ''' of the formula are returned. A query failure gives an empty list.
        ''' </summary>
        Public Function GetListeNutriments(ByVal codeFormule As Integer) As List(Of EvremexFormuleRegionalNutriment)
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Using db As New EvremexDataContext
                    Dim listeNutriments As List(Of EvremexFormuleRegionalNutriment) = (From source In db.EvremexFormuleRegionalNutriment
                                                                                Where source.Code_evremex_formule_regional = codeFormule _
                                                                                    And source.Code_region = Declarations.CODE_REGION_BASE _
                                                                                    And source.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application
                                                                                Select source).ToList
                    Return listeNutriments
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return New List(Of EvremexFormuleRegionalNutriment)
            End Try
        End Function

        ''' <summary>
        ''' Deletes the nutrient rows of one recipe parameter set for the base technician and base
        ''' region. It returns True even when no row matched, and False only when an exception was
        ''' logged.
        ''' </summary>
        Public Shared Function SupprimerNutriments(ByVal codeParametres As Integer) As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Using db As New EvremexDataContext
                    Dim listeNutriments As List(Of EvremexRecetteParametresNutriment) = (From source In db.EvremexRecetteparametresNutriment
                                                                                Where source.Code_evremex_recette_parametres = codeParametres _
                                                                                    And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                                                    And source.Code_region_user = Declarations.CODE_REGION_BASE
                                                                                Select source).ToList

                    ' The rows are loaded first and then deleted in a single submit, without an
                    ' explicit transaction.
                    db.EvremexRecetteparametresNutriment.DeleteAllOnSubmit(listeNutriments)
                    db.SubmitChanges()
                    Return True

                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Replaces the stored nutrients of the recipe parameter set with the values of the
        ''' mineral's combination. Nutrients whose value is Nothing get no row, so clearing a value
        ''' removes that nutrient from the set. It returns True only after the commit.
        ''' </summary>
        Public Function SauvegarderNutriments(ByVal mineralEvremex As MineralEvremex) As Boolean Implements INutrimentsRepository.SauvegarderNutriments
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Using db As New EvremexDataContext
                    ' The delete and the inserts below share one transaction, so a failed submit
                    ' keeps the recipe's old nutrient rows.
                    db.Connection.Open()
                    db.Transaction = db.Connection.BeginTransaction()
                    db.EvremexRecetteparametresNutriment.DeleteAllOnSubmit(From source In db.EvremexRecetteparametresNutriment
                                                                           Where source.Code_evremex_recette_parametres = mineralEvremex.CodeParametre _
                                                                               And source.Code_user = Declarations.CODE_TECHNICIEN_BASE _
                                                                               And source.Code_region_user = Declarations.CODE_REGION_BASE
                                                                           Select source)
                    db.SubmitChanges()
                    For Each nutriment In mineralEvremex.Combinaison.ListeNutriments
                        ' Every inserted row is tagged with the base technician, base region and
                        ' status 1, so the delete above matches it on the next save.
                        If Not IsNothing(nutriment.Valeur) Then
                            Dim nutrimentParam As New EvremexRecetteParametresNutriment With {
                                    .Code_evremex_recette_parametres = mineralEvremex.CodeParametre,
                                    .Code_nutriment = nutriment.CodeNutriment,
                                    .Code_user = Declarations.CODE_TECHNICIEN_BASE,
                                    .Code_region_user = Declarations.CODE_REGION_BASE,
                                    .Statut = 1,
                                    .Valeur = nutriment.Valeur
                                }
                            db.EvremexRecetteparametresNutriment.InsertOnSubmit(nutrimentParam)
                        End If
                    Next
                    db.SubmitChanges()
                    db.Transaction.Commit()

                End Using
                ' Reached only after the commit. An exception thrown before or during the commit
                ' goes to the handler, which logs it and returns False.
                Return True

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Imports file lines as the new regional nutrient values of the current application and
        ''' base region. Each line supplies the base code and formula code for all of its nutrients.
        ''' </summary>
        Friend Function EnregistreListeNutriments(ByVal listeLignesFichier As List(Of EvremexLigne)) As Boolean Implements INutrimentsRepository.EnregistreListeNutriments
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Using db As New EvremexDataContext
                    ' The rows to delete are read before the connection is opened and the
                    ' transaction is started, so this read is not part of the transaction.
                    Dim listeNutriments As List(Of EvremexFormuleRegionalNutriment) = (From source In db.EvremexFormuleRegionalNutriment
                                                                                Where source.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application _
                                                                                    And source.Code_region = Declarations.CODE_REGION_BASE
                                                                                Select source).ToList
                    db.Connection.Open()
                    db.Transaction = db.Connection.BeginTransaction()
                    ' Every regional nutrient row for this application and base region is removed
                    ' before any new row is inserted, within one transaction. An empty import therefore
                    ' leaves the table empty for this scope.
                    db.EvremexFormuleRegionalNutriment.DeleteAllOnSubmit(listeNutriments)
                    db.SubmitChanges()
                    For Each element In listeLignesFichier
                        For Each nutriment In element.ListeNutriments
                            ' A Nothing entry in a line's nutrient list is skipped. A nutrient
                            ' whose Valeur is Nothing is still inserted.
                            If Not IsNothing(nutriment) Then
                                Dim nutrimentDAO As New EvremexFormuleRegionalNutriment With {
                                    .Code_evremex_base_regional = element.Base.Code,
                                    .Code_evremex_formule_regional = element.Formule.CodeFormule,
                                    .Code_nutriment = nutriment.CodeNutriment,
                                    .Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application,
                                    .Code_region = Declarations.CODE_REGION_BASE,
                                    .Valeur = nutriment.Valeur,
                                    .Statut = 1
                                }
                                db.EvremexFormuleRegionalNutriment.InsertOnSubmit(nutrimentDAO)
                            End If
                        Next
                        ' Rows are submitted once per file line inside the transaction. If a later
                        ' line fails, nothing is committed, the old data stays, and the method
                        ' returns False.
                        db.SubmitChanges()
                    Next

                    ' No changes are pending after the loop unless the list is empty. In that case
                    ' this submit does nothing and the commit keeps only the delete.
                    db.SubmitChanges()
                    db.Transaction.Commit()
                End Using
                Return True
            Catch ex As Exception
                ' This handler logs with ErrorMessage, while the other methods of this class use
                ' ErrorWithoutMessage.
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Maps a regional value row. It reads the name through NutrimentX, so that entity must be
        ''' reachable. Unit name and display order are copied only when a correspondence row was
        ''' attached, and otherwise keep their defaults.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbContext As EvremexFormuleRegionalNutriment) As Model.Nutriment
            If Not IsNothing(dbContext) Then
                Dim modelNutriment As New Model.Nutriment
                modelNutriment.CodeNutriment = dbContext.Code_nutriment
                modelNutriment.Nom = dbContext.NutrimentX.NomTraduction
                modelNutriment.CodeBase = dbContext.Code_evremex_base_regional
                modelNutriment.CodeFormule = dbContext.Code_evremex_formule_regional
                modelNutriment.Valeur = dbContext.Valeur
                If Not IsNothing(dbContext.NutrimentModuleRegionalX) Then
                    modelNutriment.NomUnite = dbContext.NutrimentModuleRegionalX.Unite_mesureX.NomTraduction
                    modelNutriment.OrdreAffichage = dbContext.NutrimentModuleRegionalX.Ordre_affichage
                End If
                Return modelNutriment
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Keeps the input order. A Nothing item becomes a Nothing entry, and a Nothing list gives
        ''' Nothing rather than an empty list.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexFormuleRegionalNutriment)) As List(Of Model.Nutriment)
            If Not IsNothing(dbcontext) Then
                Dim listeNutriment As New List(Of Model.Nutriment)
                For Each item In dbcontext
                    listeNutriment.Add(DbContextToModel(item))
                Next
                Return listeNutriment
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Maps a recipe parameter row that carries no base or formula code. Unlike the regional
        ''' overload, it reads the correspondence without a check.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbContext As EvremexRecetteParametresNutriment) As Model.Nutriment

            If Not IsNothing(dbContext) Then
                Dim modelNutriment As New Model.Nutriment
                modelNutriment.CodeNutriment = dbContext.Code_nutriment
                modelNutriment.Nom = dbContext.NutrimentX.NomTraduction
                modelNutriment.Valeur = dbContext.Valeur
                ' The unit and display order require NutrimentModuleRegionalX and its unit entity
                ' to be set, as GetListNutriments does when a module 8 correspondence exists.
                modelNutriment.NomUnite = dbContext.NutrimentModuleRegionalX.Unite_mesureX.NomTraduction
                modelNutriment.OrdreAffichage = dbContext.NutrimentModuleRegionalX.Ordre_affichage
                Return modelNutriment
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Same list contract as the regional overload: order is kept, Nothing items map to
        ''' Nothing, and a Nothing list gives Nothing.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexRecetteParametresNutriment)) As List(Of Model.Nutriment)
            If Not IsNothing(dbcontext) Then
                Dim listeNutriment As New List(Of Model.Nutriment)
                For Each item In dbcontext
                    listeNutriment.Add(DbContextToModel(item))
                Next
                Return listeNutriment
            Else
                Return Nothing
            End If
        End Function
    End Class
End Namespace
