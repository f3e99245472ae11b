' Reads and writes nutrients and their formulation parameters through the shared LINQ to SQL
' context db, mostly scoped to the current application code from GestionInterfaces. Parameters
' live in a world table and a regional table limited to CODE_REGION_BASE; the readers prefer
' regional rows and fall back to world rows. Saving a parameter row deletes the old rows and then
' inserts the new one, each step with its own SubmitChanges, while deleting a nutrient runs a
' fixed chain of usage checks and cascading deletes first. Most methods log their entry, catch any
' exception, log it and return Nothing or False. Option Strict Off lets
' GetElementByCodeFormulation reach NutrimentX on rows typed only as Object.
Option Strict Off

Imports System.Data.Linq


Public Class NutrimentRepository

    ''' <summary>
    ''' Returns the nutrients linked to the current application, sorted by translated name; with
    ''' obsolete = True nothing is filtered, otherwise obsolete ones are dropped.
    ''' </summary>
    Public Shared Function GetListeElements(Optional ByVal obsolete As Boolean = False) As List(Of Nutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result As List(Of Nutriment)
            'pas de filtrage d'obso si on a besoin d'afficher la liste entiere (pour la gestion d'inventaires)
            If obsolete Then
                ' The two From clauses with an equality Where act as an inner join, so a nutrient
                ' appears once for each application row that matches it.
                result = (From source In db.Nutriment
                              From app In db.NutrimentApplicationJALVELIO
                            Where source.Code_nutriment = app.Code_nutriment _
                            And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                            Select source).ToList()
            Else
                result = (From source In db.Nutriment
                              From app In db.NutrimentApplicationJALVELIO
                            Where source.Code_nutriment = app.Code_nutriment _
                            And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                            And (source.Obsolete = False _
                             Or Not source.Obsolete.HasValue)
                            Select source).ToList()
            End If
            ' The sort runs in memory on the materialized list, by NomTraduction, after the
            ' database query has returned.
            Return result.OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Nothing signals a failure, not an empty result; an empty list means no nutrient
            ' matched.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one nutrient by its code, in any application; SingleOrDefault gives Nothing when
    ''' absent and throws on duplicates, which the Catch also turns into Nothing.
    ''' </summary>
    Public Shared Function GetElementByCode(codeNutriment As Integer) As Nutriment
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result As Nutriment
            result = (From source In db.Nutriment
                        Where source.Code_nutriment = codeNutriment
                        Select source).SingleOrDefault()
            Return result
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Contains on the local list becomes an IN filter in SQL, so only the listed codes come back,
    ''' sorted by display order; an empty list gives an empty result.
    ''' </summary>
    Public Shared Function GetListeElementsByCodes(codesNutriment As List(Of Integer)) As List(Of Nutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result As List(Of Nutriment)
            result = (From source In db.Nutriment
                        Where codesNutriment.Contains(source.Code_nutriment)
                        Select source).OrderBy(Function(source) source.Ordre_affichage).ToList()
            Return result
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the effective parameter set for the application: every regional row for the base
    ''' region, then each world row whose nutrient has no regional row. Example: regional codes 3
    ''' and 7, world codes 1, 3 and 5 give regional 3, regional 7, world 1, world 5.
    ''' </summary>
    Friend Shared Function GetElementsFormulation() As List(Of ParametresNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result As New List(Of ParametresNutriment)
            Dim ListeNutrimentsMondiaux = (From source In db.NutrimentApplicationJALVELIO
                                Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                Select source).OrderBy(Function(source) source.Code_nutriment).ToList()
            Dim ListeNutrimentsRegionaux = (From source In db.NutrimentApplicationJALVELIORegion
                                Where source.Code_region = CODE_REGION_BASE _
                                And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                Select source).OrderBy(Function(source) source.Code_nutriment).ToList()

            'on place en premier les elements des tables regionales(qui font ref) puis on ajoute les elements des tables mondiales qui n'ont pas ete reconduits dnas les tables regionales
            Dim ListeCodesNutrimentRegionaux As New List(Of Integer)
            ' Both row types are added to a List(Of ParametresNutriment), so each is treated
            ' through that type from here on.
            For Each elem As NutrimentApplicationJALVELIORegion In ListeNutrimentsRegionaux
                result.Add(elem)
                ListeCodesNutrimentRegionaux.Add(elem.Code_nutriment)
            Next
            For Each elem As NutrimentApplicationJALVELIO In ListeNutrimentsMondiaux
                ' Contains is a linear scan of the regional codes, run once per world row.
                If Not ListeCodesNutrimentRegionaux.Contains(elem.Code_nutriment) Then
                    result.Add(elem)
                End If
            Next
            Return result
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the parameter row for one nutrient: the base-region row unless location is MONDIAL,
    ''' else or when that row is absent the world row for the current application.
    ''' </summary>
    Friend Shared Function GetElementsFormulationByCodeNutriment(codeNutriment As Integer, location As Declarations.Location) As ParametresNutriment
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result As ParametresNutriment = Nothing
            'verif nurimenrs regionnaux
            If Not location = Declarations.Location.MONDIAL Then
                result = (From source In db.NutrimentApplicationJALVELIORegion
                            Where source.Code_nutriment = codeNutriment _
                            And source.Code_region = CODE_REGION_BASE _
                            And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                            Select source).SingleOrDefault()
            End If

            ' Reached both when MONDIAL skipped the regional lookup and when it found no row;
            ' Nothing is returned if neither table has one.
            If IsNothing(result) Then
                result = (From source In db.NutrimentApplicationJALVELIO
                            Where source.Code_nutriment = codeNutriment _
                            And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                            Select source).SingleOrDefault()
            End If

            Return result
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the nutrients whose parameter rows use this formulation code, each carrying its row
    ''' in ParametreNutriment. Regional rows win as a whole: if even one regional row matches, no
    ''' world row is read at all, unlike the per-nutrient merge in GetElementsFormulation.
    ''' </summary>
    Public Shared Function GetElementByCodeFormulation(codeFormulation As String) As List(Of Nutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result As New List(Of Nutriment)
            Dim listeAppNutriment As IList = (From source In db.NutrimentApplicationJALVELIORegion
                                Where source.Code_formulation = codeFormulation _
                                And source.Code_region = CODE_REGION_BASE _
                                And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                Select source).ToList
            If listeAppNutriment.Count = 0 Then
                listeAppNutriment = (From source In db.NutrimentApplicationJALVELIO
                                Where source.Code_formulation = codeFormulation _
                                And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                Select source).ToList
            End If
            'on remplace les objet NutrimentX par les objets ParametresNutriment
            For Each appNut As Object In listeAppNutriment
                ' The loop variable is Object, so NutrimentX and ParametreNutriment are resolved
                ' at run time for either row type.
                appNut.NutrimentX.ParametreNutriment = appNut
                result.Add(appNut.NutrimentX)
            Next
            Return result
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same selection as GetListeElements, re-sorted by Ordre_affichage; if that call returns
    ''' Nothing, OrderBy throws and the Catch returns Nothing too.
    ''' </summary>
    Public Shared Function GetListeElementsOrdreAffichage(Optional ByVal obsolete As Boolean = False) As List(Of Nutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeNut As List(Of Nutriment) = GetListeElements(obsolete)
            Return listeNut.OrderBy(Function(x) x.Ordre_affichage).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes the base-region parameter rows of one nutrient for the current application and
    ''' commits at once; True even when no row matched.
    ''' </summary>
    Public Shared Function SupprimerParametresRegionaux(codeNutriment As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Entry is logged twice here.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The query is deferred and only enumerated by DeleteAllOnSubmit, which queues each
            ' matching row for deletion.
            db.NutrimentApplicationJALVELIORegion.DeleteAllOnSubmit((From source In db.NutrimentApplicationJALVELIORegion
                                Where source.Code_nutriment = codeNutriment _
                                And source.Code_region = CODE_REGION_BASE _
                                And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                Select source))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as SupprimerParametresRegionaux for the world table, with no region filter.
    ''' </summary>
    Public Shared Function SupprimerParametresMondiaux(codeNutriment As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.NutrimentApplicationJALVELIO.DeleteAllOnSubmit((From source In db.NutrimentApplicationJALVELIO
                                Where source.Code_nutriment = codeNutriment _
                                And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                Select source))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Replaces the nutrient's base-region row with one built from parametres; errors are logged
    ''' and swallowed, so callers get no signal of failure.
    ''' </summary>
    Public Shared Sub SauvegarderParametresRegionaux(codeNutriment As Integer, parametres As ParametresNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The delete commits before the insert is queued; its Boolean result is ignored, so
            ' the insert is attempted even if the delete failed.
            SupprimerParametresRegionaux(codeNutriment)
            ' Application and region come from the current context and Code_nutriment from the
            ' argument, not from parametres; only formulation, lab, coefficients and display order
            ' are copied.
            Dim nouveau As New NutrimentApplicationJALVELIORegion With {.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, _
                                                               .Code_formulation = parametres.Code_formulation, _
                                                               .Code_labo = parametres.Code_labo, _
                                                               .Code_nutriment = codeNutriment, _
                                                               .Coeff_formulation = parametres.Coeff_formulation, _
                                                               .Coeff_labo = parametres.Coeff_labo, _
                                                               .Ordre_affichage = parametres.Ordre_affichage, _
                                                               .Code_region = CODE_REGION_BASE}
            db.NutrimentApplicationJALVELIORegion.InsertOnSubmit(nouveau)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' World-table counterpart of SauvegarderParametresRegionaux, with the same delete-then-insert
    ''' steps and no region column.
    ''' </summary>
    Public Shared Sub SauvegarderParametresMondiaux(codeNutriment As Integer, parametres As ParametresNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            SupprimerParametresMondiaux(codeNutriment)
            Dim nouveau As New NutrimentApplicationJALVELIO With {.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, _
                                                               .Code_formulation = parametres.Code_formulation, _
                                                               .Code_labo = parametres.Code_labo, _
                                                               .Code_nutriment = codeNutriment, _
                                                               .Coeff_formulation = parametres.Coeff_formulation, _
                                                               .Coeff_labo = parametres.Coeff_labo, _
                                                               .Ordre_affichage = parametres.Ordre_affichage}
            db.NutrimentApplicationJALVELIO.InsertOnSubmit(nouveau)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts a new nutrient and commits; on failure logs, calls GestionBase's discard routine and
    ''' returns False.
    ''' </summary>
    Public Shared Function AjouterElement(_nutrimentSource As Nutriment) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            'ajout d'un nouvel element de nutriment
            _nutrimentSource.Unite_mesureX = Nothing
            _nutrimentSource.NutrimentOrgX = Nothing
            db.Nutriment.InsertOnSubmit(_nutrimentSource)

            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Takes no argument: it commits every pending change held by db, so callers edit entities
    ''' already loaded through this context and then call it.
    ''' </summary>
    Public Shared Function ModifierElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'enregistrement des modifs
        Try
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Deletes a nutrient only when no product table uses it; its parameter rows for this
    ''' application are removed first, and the nutrient itself goes only if no other application or
    ''' region still holds a parameter row for it.
    ''' </summary>
    Public Shared Function SupprimerNutriment(_nutrimentEnCours As Nutriment) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If IsNutrimentSupprimable(_nutrimentEnCours) Then
                If SupprimerNutrimentSolution(_nutrimentEnCours) Then
                    ' The parameter deletes above are already committed, so when this check stops
                    ' the delete those rows stay removed.
                    If Not NutrimentSolutionUtilise(_nutrimentEnCours) Then
                        ' Categories and translations are removed through other repositories
                        ' before the nutrient row is queued; their results are not checked.
                        SupprimerCategories(_nutrimentEnCours)
                        SupprimerTraduction(_nutrimentEnCours.Code_nutriment)
                        db.Nutriment.DeleteOnSubmit(_nutrimentEnCours)
                        db.SubmitChanges()
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Delegates to TraductionRepository with the "NUTRIMENT" tag and this nutrient's code.
    ''' </summary>
    Public Shared Function SupprimerTraduction(codeNutriment As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return TraductionRepository.SupprimerTraduction(codeNutriment, "NUTRIMENT", "")
    End Function


    ''' <summary>
    ''' Delegates the removal of the nutrient's category links to NutrimentCategorieRepository.
    ''' </summary>
    Public Shared Sub SupprimerCategories(_nutrimentEnCours As Nutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        NutrimentCategorieRepository.SupprimerCategories(_nutrimentEnCours.Code_nutriment)
    End Sub


    ''' <summary>
    ''' True when any parameter row, world or regional, of any application or region, still names
    ''' this nutrient.
    ''' </summary>
    Public Shared Function NutrimentSolutionUtilise(_nutrimentEnCours As Nutriment) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim cpt As Integer = (From listePrN In db.NutrimentApplicationJALVELIO
                    Where listePrN.Code_nutriment = _nutrimentEnCours.Code_nutriment
                    Select listePrN).Count
            If cpt > 0 Then Return True

            cpt = (From listePrN In db.NutrimentApplicationJALVELIORegion
                    Where listePrN.Code_nutriment = _nutrimentEnCours.Code_nutriment
                    Select listePrN).Count
            If cpt > 0 Then Return True

            Return False
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            ' An error reports False, "not used", which SupprimerNutriment takes as leave to go
            ' on.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes the world rows, then the regional rows only if the first delete succeeded; the
    ''' result is that of the regional delete.
    ''' </summary>
    Public Shared Function SupprimerNutrimentSolution(_nutrimentEnCours As Nutriment) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If SupprimerParametresMondiaux(_nutrimentEnCours.Code_nutriment) Then
                Return SupprimerParametresRegionaux(_nutrimentEnCours.Code_nutriment)
            End If
            Return False
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' True only when none of the world, national and regional product tables references the
    ''' nutrient; stops at the first table with a match.
    ''' </summary>
    Public Shared Function IsNutrimentSupprimable(_nutrimentEnCours As Nutriment) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim cpt As Integer = (From listePrN In db.NutrimentProduitMondial
                    Where listePrN.Code_nutriment = _nutrimentEnCours.Code_nutriment
                    Select listePrN).Count
            If cpt > 0 Then Return False
            cpt = (From listePrN In db.NutrimentProduitNational
                    Where listePrN.Code_nutriment = _nutrimentEnCours.Code_nutriment
                    Select listePrN).Count
            If cpt > 0 Then Return False
            cpt = (From listePrR In db.NutrimentProduitRegional
                    Where listePrR.Code_nutriment = _nutrimentEnCours.Code_nutriment
                    Select listePrR).Count
            If cpt > 0 Then Return False

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            ' An error reports False, which blocks the deletion in SupprimerNutriment.
            Return False
        End Try
    End Function



    ''' <summary>The nutrients listed for a category in the local base, in display order.</summary>
    Public Shared Function GetListeElementsByCategorieLocal(codeCategorie As Integer) As List(Of Nutriment)
        ' Has no Try block, so database errors reach the caller; nutrients come as the NutrimentX
        ' of each category row, in that repository's order.
        Return NutrimentCategorieRepository.GetListeElementsByCategorie(codeCategorie).Select(Function(source) source.NutrimentX).ToList()
    End Function

    ''' <summary>
    ''' The code of the nutrient whose abbreviation is this one (case ignored); 0, which no
    ''' nutrient has, when there is none.
    ''' </summary>
    Public Shared Function GetCodeByAbbreviation(abbreviation As String) As Integer
        ' ToUpper on both sides gives the case-insensitive match; FirstOrDefault takes the first
        ' nutrient if several share the abbreviation, and there is no Try block here.
        Return (From source In db.Nutriment
                Where source.Abbreviation.ToUpper = abbreviation.ToUpper
                Select source.Code_nutriment).FirstOrDefault()
    End Function

End Class
