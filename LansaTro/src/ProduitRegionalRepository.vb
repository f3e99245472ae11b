''' <summary>
''' Reads regional products (ProduitRegional rows) and their nutrient rows from the shared data
''' context Declarations.db through LINQ queries; the class keeps no state of its own, so every
''' method depends on that context being ready when it is called. Many queries fall back to
''' CODE_REGION_BASE when no usable region is given, and many leave out mineral-card rows
''' (Mineral_carte True). Each query is run at once with ToList or SingleOrDefault, so callers get
''' finished results. Most methods catch any error, pass it to Logger.ErrorMessage and return an
''' empty list or Nothing; GetListeAllProduitsRegionauxEtMAC and GetProduitEvremex have no Try, so
''' their errors reach the caller.
''' </summary>
Public Class ProduitRegionalRepository

    Public Shared Function GetElementByCode(ByVal codeProduitRegional As Integer, Optional codeRegion As Integer = -1) As ProduitRegional

        ' The current method is handed to Logger.EcritFunctionName before any work, the same first
        ' step as in every method here.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Only negative codes are replaced, so the default -1 becomes the base region while 0
            ' is searched as a real region code; GetListeElementsParam treats 0 the other way.
            If codeRegion < 0 Then
                codeRegion = Declarations.CODE_REGION_BASE
            End If

            Dim query = From source In Declarations.db.ProduitRegional
                        Where (source.Code_produit_regional = codeProduitRegional) And source.Code_region = codeRegion
                        Select source

            ' SingleOrDefault gives Nothing when no row matches and throws when two rows share
            ' this product and region code; the Catch turns that throw into Nothing too, so a
            ' caller cannot tell a duplicate from a missing product.
            Dim un = query.SingleOrDefault()

            Return un

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns every product of one region, mineral-card rows and obsolete rows included, in no set
    ''' order.
    ''' </summary>
    Public Shared Function GetListeAllElements(Optional codeRegion As Integer = -1) As List(Of ProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If codeRegion < 0 Then
                codeRegion = Declarations.CODE_REGION_BASE
            End If

            Dim listeProduitsRegionaux = From source In Declarations.db.ProduitRegional
                                         Where source.Code_region = codeRegion
                                         Select source

            ' The LINQ query is deferred, so ToList inside the Try is what actually runs it; a
            ' database error is therefore caught here and becomes an empty list.
            Return listeProduitsRegionaux.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of ProduitRegional)
        End Try

    End Function

    ''' <summary>
    ''' Returns names only, always from the base region and never mineral-card products. A product
    ''' matches when its Code_categorie is in the array, so an empty array gives an empty list.
    ''' </summary>
    Public Shared Function GetListeProduitsRegionauxByCategories(ByVal categories As Integer()) As List(Of String)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Dim listeProduitsRegionaux = From source In Declarations.db.ProduitRegional
                                         Where (categories.Contains(source.Code_categorie) And source.Code_region = Declarations.CODE_REGION_BASE _
                                         And source.Mineral_carte = False)
                                         Select source.Nom Order By Nom

            ' Names come back sorted by Nom, so the list can be shown as it is.
            Return listeProduitsRegionaux.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of String)
        End Try

    End Function

    ''' <summary>
    ''' Like GetListeAllElements, but without mineral-card rows and sorted by Nom; obsolete products
    ''' stay in.
    ''' </summary>
    Public Shared Function GetListeProduitsRegionaux(Optional codeRegion As Integer = -1) As List(Of ProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            If codeRegion < 0 Then
                codeRegion = Declarations.CODE_REGION_BASE
            End If

            Dim listeProduitsRegionaux = From source In Declarations.db.ProduitRegional
                                         Where source.Code_region = codeRegion _
                                         And source.Mineral_carte = False
                                         Select source Order By source.Nom

            Return listeProduitsRegionaux.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of ProduitRegional)
        End Try

    End Function

    ''' <summary>
    ''' No region filter here: obsolete, non-mineral products of every region are returned, sorted
    ''' by Nom.
    ''' </summary>
    Public Shared Function GetListeProduitsRegionauxObsolete() As List(Of ProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Dim listeProduitsRegionaux = From source In Declarations.db.ProduitRegional
                                         Where source.Obsolete = True _
                                         And source.Mineral_carte = False
                                         Select source Order By source.Nom

            Return listeProduitsRegionaux.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of ProduitRegional)
        End Try

    End Function

    ' Pour Aperçu web
    Public Shared Function GetListeAllProduitsRegionaux() As List(Of ProduitRegional)

        ' Every non-mineral product of every region and of any obsolete state, unsorted.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim listeProduitsRegionaux = From source In Declarations.db.ProduitRegional
                                         Where source.Mineral_carte = False
                                         Select source

            Return listeProduitsRegionaux.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of ProduitRegional)
        End Try

    End Function

    ''' <summary>
    ''' Returns a list rather than one row because several base-region products can share one
    ''' Code_formulation; no match gives an empty list.
    ''' </summary>
    Public Shared Function GetElementByCodeFormulation(formulation As String) As List(Of ProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Dim produitRegionalListe = From source In Declarations.db.ProduitRegional
                                       Where source.Mineral_carte = False _
                                       And source.Code_formulation = formulation _
                                       And source.Code_region = CODE_REGION_BASE
                                       Select source

            Return produitRegionalListe.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of ProduitRegional)
        End Try

    End Function

    ''' <summary>
    ''' Matches Origine exactly, across all regions, without mineral-card rows.
    ''' </summary>
    Public Shared Function GetElementByOrigine(origine As String) As List(Of ProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Dim produitRegionalListe = From source In Declarations.db.ProduitRegional
                                       Where source.Mineral_carte = False _
                                       And source.Origine = origine
                                       Select source

            Return produitRegionalListe.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of ProduitRegional)
        End Try

    End Function

    '----------------------------------------------------------------
    ' Charger liste des éléments nutritionnels
    '----------------------------------------------------------------
    Friend Shared Function ChargerListeNutriments(ByVal code_produit_regional As Integer, ByVal code_region As Integer) As List(Of NutrimentProduitRegional)

        ' Both codes are used as given: no region fallback is applied, so the caller must pass a
        ' real region code.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim listeNutriments = From source In Declarations.db.NutrimentProduitRegional
                                  Where source.Code_produit_regional = code_produit_regional And source.Code_region = code_region
                                  Select source

            Return listeNutriments.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of NutrimentProduitRegional)
        End Try

    End Function

    '----------------------------------------------------------------
    'Liste de produits Regionaux selon un réglage de l'interface
    '----------------------------------------------------------------
    Public Shared Function GetListeElementsParam(obsolete As Boolean, codeRegion As Integer, toutesLesMarques As Boolean, mineraux As Boolean) As List(Of ProduitRegional)

        ' Each of the four branches builds the same query and differs only in the obsolete and
        ' brand filters; mineraux picks one side, so True returns only mineral-card products,
        ' never both kinds.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Here 0 means the base region, while a negative code is searched as it is.
            If codeRegion = 0 Then codeRegion = CODE_REGION_BASE

            ' When toutesLesMarques is False, only products whose Code_marque is
            ' CODE_MARQUE_DEFAUT or 0 are kept.
            If toutesLesMarques Then
                ' A True obsolete flag means no Obsolete filter at all, so current and obsolete
                ' products both come back. For example (False, 0, False, False) gives base-region,
                ' non-obsolete, non-mineral products of the default or zero brand, sorted by Nom.
                If obsolete Then
                    Dim listeTotale = From prod In Declarations.db.ProduitRegional
                                 Where prod.Code_region = codeRegion _
                                       And prod.Mineral_carte = mineraux
                                 Select prod
                    ' The sort is added on top of the first query and nothing runs until ToList,
                    ' so filtering and sorting execute as one query.
                    Dim listeTriee = From prod In listeTotale
                                     Order By prod.Nom

                    Return listeTriee.ToList()
                Else
                    Dim listeTotale = From prod In Declarations.db.ProduitRegional
                         Where Not prod.Obsolete _
                               And prod.Code_region = codeRegion _
                               And prod.Mineral_carte = mineraux
                         Select prod

                    Dim listeTriee = From prod In listeTotale
                                     Order By prod.Nom

                    Return listeTriee.ToList()
                End If
            Else

                If obsolete Then
                    Dim listeTotale = From prod In Declarations.db.ProduitRegional
                        Where prod.Code_region = codeRegion _
                              And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0) _
                              And prod.Mineral_carte = mineraux
                        Select prod

                    Dim listeTriee = From prod In listeTotale
                                     Order By prod.Nom

                    Return listeTriee.ToList()
                Else
                    Dim listeTotale = From prod In Declarations.db.ProduitRegional
                        Where Not prod.Obsolete _
                              And prod.Code_region = codeRegion _
                              And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0) _
                              And prod.Mineral_carte = mineraux
                        Select prod

                    Dim listeTriee = From prod In listeTotale
                                     Order By prod.Nom
                    Return listeTriee.ToList()

                End If

            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Unlike the list methods above, failure here returns Nothing rather than an empty
            ' list, so callers must check for Nothing before using the result.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Every regional product of every region, mineral-card (MAC) products included.
    ''' </summary>
    Public Shared Function GetListeAllProduitsRegionauxEtMAC() As List(Of ProduitRegional)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' There is no filter and no Try: every row of every region comes back, and a data error
        ' goes straight to the caller.
        Return (From source In Declarations.db.ProduitRegional Select source).ToList()

    End Function

    ''' <summary>
    ''' The base region's product made from this EvreMex formula and base, Nothing when there is
    ''' none; several such products make SingleOrDefault throw, as in the EvreMex repositories.
    ''' </summary>
    Public Shared Function GetProduitEvremex(codeFormule As Integer, codeBase As Integer) As ProduitRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Without a Try, a failed query or the exception from SingleOrDefault is not logged here
        ' and reaches the caller.
        Return (From prod In Declarations.db.ProduitRegional
                Where prod.Code_evremex_formule = codeFormule And prod.Code_evremex_base = codeBase And prod.Code_region = CODE_REGION_BASE
                Select prod).SingleOrDefault()
    End Function

End Class
