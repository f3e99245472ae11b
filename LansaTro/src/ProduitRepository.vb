' Product lookups and writes for the product table, all through the shared context db, mostly
' limited to rows owned by CODE_TECHNICIEN_BASE in CODE_REGION_BASE. Each lookup runs one query
' chosen by its Boolean flags, sorts by Nom where it sorts, and materialises a List. Read errors
' are logged and turn into Nothing or an empty list, depending on the method. Writes change
' entities that db tracks and then call db.SubmitChanges, which saves every pending change in the
' context, not only the one just made.
Imports System.Linq.Expressions
Public Class ProduitRepository


    ''' <summary>
    ''' Keeps non-obsolete, non-regional rows, where a Nothing Regional counts as False. A row with
    ''' Statut 3 stays only if Mineral_carte is False; any other Statut passes. Unless
    ''' toutesLesMarques is set, only brand CODE_MARQUE_DEFAUT or brand 0 is kept. On error the
    ''' result is Nothing, so callers must check for it.
    ''' </summary>
    Public Shared Function GetListeElementsSansRegional(OPTIONAL toutesLesMarques As Boolean = False) As List(Of Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If toutesLesMarques Then
                Return db.Produit.Where(Function(pr) pr.Obsolete = False And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Regional.GetValueOrDefault = False AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = False)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
            Else
                Return db.Produit.Where(Function(pr) pr.Obsolete = False And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Regional.GetValueOrDefault = False AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = False) And (pr.Code_marque = CODE_MARQUE_DEFAUT Or pr.Code_marque = 0)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function
	
	''' <summary>
	''' Same filters as GetListeElementsSansRegional, except that obsolete picks which rows come
	''' back: True returns only obsolete rows and False returns only current ones, never both. With
	''' obsolete False the result equals GetListeElementsSansRegional for the same toutesLesMarques.
	''' </summary>
	Public Shared Function ChargerListeElementNutrimentsImpose(obsolete As Boolean, OPTIONAL toutesLesMarques As Boolean = False) As List(Of Produit)


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If toutesLesMarques Then
                If obsolete = False Then
                    Return db.Produit.Where(Function(pr) pr.Obsolete = False And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Regional.GetValueOrDefault = False AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = False)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                Else
                    Return db.Produit.Where(Function(pr) pr.Obsolete = True And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Regional.GetValueOrDefault = False AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = False)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                End If

            Else
                If obsolete = False Then
                    Return db.Produit.Where(Function(pr) pr.Obsolete = False And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Regional.GetValueOrDefault = False AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = False) And (pr.Code_marque = CODE_MARQUE_DEFAUT Or pr.Code_marque = 0)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                Else
                    Return db.Produit.Where(Function(pr) pr.Obsolete = True And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Regional.GetValueOrDefault = False AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = False) And (pr.Code_marque = CODE_MARQUE_DEFAUT Or pr.Code_marque = 0)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                End If
				End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the methods above, Regional is not filtered, and mineraux sets which Statut 3 rows
    ''' survive. With mineraux True, a Statut 3 row is kept only if Mineral_carte is True. With
    ''' False, only if it is False.
    ''' </summary>
    Public Shared Function GetListeElements(obsolete As Boolean, OPTIONAL toutesLesMarques As Boolean = False, OPTIONAL inconnu As Boolean = False, Optional mineraux As Boolean = False) As List(Of Produit)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim produits As List(Of Produit)
            If toutesLesMarques Then
                If obsolete Then
                    produits = db.Produit.Where(Function(pr) pr.Obsolete = True And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = mineraux)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                Else
                    produits = db.Produit.Where(Function(pr) pr.Obsolete = False And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = mineraux)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                End If

            Else
                If obsolete Then
                    produits = db.Produit.Where(Function(pr) pr.Obsolete = True And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = mineraux) And (pr.Code_marque = CODE_MARQUE_DEFAUT Or pr.Code_marque = 0)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                Else
                    produits = db.Produit.Where(Function(pr) pr.Obsolete = False And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = mineraux) And (pr.Code_marque = CODE_MARQUE_DEFAUT Or pr.Code_marque = 0)).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()
                End If
            End If


            ' The inconnu filter runs in memory on the list already loaded, keeping only rows with
            ' Code_categorie 0. For example, loaded rows with categories 0, 4 and 0 give a list of
            ' two.
            If inconnu AndAlso Not IsNothing(produits) Then

                Return produits.Where(Function(source) source.Code_categorie = 0).Select(Function(source) source).ToList

            Else

                Return produits

            End If


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    Public Shared Function GetElementByCode(codeProduit As Integer) As Produit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' SingleOrDefault throws when two rows share the code for this technician and region.
            ' The Catch then returns Nothing, so a duplicate looks the same as no match.
            Return db.Produit.Where(Function(source) source.Code_produit = codeProduit And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE).Select(Function(source) source).SingleOrDefault
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each flag widens its own clause. toutEleveurs drops the farmer test, which otherwise keeps
    ''' the given farmer or farmer 0. toutesLesMarques drops the brand test. Codes in
    ''' listeCodesChoisi or listeCodesACacher are excluded, and the category must be in
    ''' codesCategories.
    ''' </summary>
    Public Shared Function ChargerListeProduits(_codeEleveur As Integer, codesCategories As List(Of Integer), toutEleveurs As Boolean, listeCodesChoisi As List(Of Integer), listeCodesACacher As List(Of Integer), OPTIONAL toutesLesMarques As Boolean = False) As List(Of Produit)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Using ts As New Basesandeasy

                Return db.Produit.Where(Function(pr) pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE AndAlso Not listeCodesChoisi.Contains(pr.Code_produit) AndAlso Not listeCodesACacher.Contains(pr.Code_produit) AndAlso (pr.Statut <> 3 OrElse pr.Mineral_carte = False) AndAlso (pr.Code_eleveur = _codeEleveur Or pr.Code_eleveur = 0 Or toutEleveurs) AndAlso (pr.Code_marque = CODE_MARQUE_DEFAUT Or pr.Code_marque = 0 Or toutesLesMarques) AndAlso codesCategories.Contains(pr.Code_categorie) AndAlso pr.Obsolete = False).Select(Function(pr) pr).OrderBy(Function(pr) pr.Nom).ToList()

            End Using

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Unlike the lookups above, failure gives an empty list rather than Nothing, so
            ' callers can loop over the result directly.
            Return New List(Of Produit)
        End Try


    End Function
    ''' <summary>
    ''' Wraps each product from ChargerListeProduits in a ProduitExtended. On error it returns an
    ''' empty list without logging.
    ''' </summary>
    Public Shared Function GetListeProduitsExtended(_codeEleveur As Integer, codesCategories As List(Of Integer), toutEleveurs As Boolean, listeCodesChoisi As List(Of Integer), listeCodesACacher As List(Of Integer), toutesLesMarques As Boolean, ration As Ration) As List(Of ProduitExtended)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim listeProduits As List(Of Produit) = ChargerListeProduits(_codeEleveur, codesCategories, toutEleveurs, listeCodesChoisi, listeCodesACacher, toutesLesMarques)
            Dim listeProduitsExtended As New List(Of ProduitExtended)
            For Each produit In listeProduits
                Dim produitExtended As New ProduitExtended

                produitExtended.Produit = produit
                ' Writes Nom into Nom_ration on the Produit object the query returned, not on a
                ' copy. Any other code holding that same object sees the new value.
                produitExtended.Produit.Nom_ration = produitExtended.Produit.Nom

                listeProduitsExtended.Add(produitExtended)
            Next
            Return listeProduitsExtended
        Catch ex As Exception
            Return New List(Of ProduitExtended)
        End Try


    End Function

    Friend Shared Function AjouterProduit(produitAAjouter As Produit) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The insert is only queued on db. SubmitChanges then sends it, together with any
            ' other change pending in the shared context.
            db.Produit.InsertOnSubmit(produitAAjouter)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ' Failures are written and sent with EcritLog and EnvoieLog rather than
            ' Logger.ErrorMessage, and reported to the caller as False.
            EcritLog(ex.Message)
            EnvoieLog(True, False)
            Return False
        End Try

    End Function

    Public Shared Function IsEleveurUtilise(codeEleveur As Integer, codeUser As Integer, codeRegionUser As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Counts products that point to the farmer for the given user and region; one is enough to
        ' return True. There is no Try here, so a query error reaches the caller.
        Dim total As Integer = db.Produit.Where(Function(source) source.Code_eleveur = codeEleveur AndAlso source.Code_user = codeUser AndAlso source.Code_region_user = codeRegionUser).Count
        If total > 0 Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Queues every row of the list and saves them in one SubmitChanges.
    ''' </summary>
    Friend Shared Sub AjouterNutrimentsProduit(listeNutrimentsAAjouter As List(Of NutrimentProduit))


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            db.NutrimentProduit.InsertAllOnSubmit(listeNutrimentsAAjouter)
            db.SubmitChanges()


        Catch ex As Exception
            ' On failure GestionBase.DiscardInsertsAndDeletes is called before logging. Being a
            ' Sub, this method gives the caller no sign that it failed.
            GestionBase.DiscardInsertsAndDeletes()
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try

    End Sub

    Public Shared Function GetListeProduitsByEleveur(codeEleveur As Integer, codeUser As Integer, codeRegionUser As Integer) As List(Of Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Unlike the lookups above, this uses the user and region passed in rather than the
            ' base technician's, and the result is not sorted.
            Return db.Produit.Where(Function(source) source.Code_eleveur = codeEleveur AndAlso source.Code_user = codeUser AndAlso source.Code_region_user = codeRegionUser).Select(Function(source) source).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of Produit)
        End Try

    End Function


    ''' <summary>
    ''' Saves the changes made to a product of the context. On failure the message is logged and
    ''' sent, and False is returned, as AjouterProduit does.
    ''' </summary>
    Friend Shared Function ModifierProduit(produitAModifier As Produit) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' produitAModifier is not read. The caller must already have changed the tracked
            ' entity, and every pending change in db is saved along with it.
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
            Return False
        End Try
    End Function

    ''' <summary>Stamps today as the product's last use; a ration line with no farmer product has none.</summary>
    Friend Shared Sub MettreAJourDateUtilisation(produit As Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(produit) Then Return
        ' Date.Now stores the time of day as well as the date. No Try surrounds the save, so a
        ' failure reaches the caller.
        produit.Date_derniere_utilisation = Date.Now
        db.SubmitChanges()
    End Sub

    ''' <summary>
    ''' The base technician's mineral products not deleted (Statut 3), by name: the products the
    ''' EvreMex recipes are matched against on base and formula codes.
    ''' </summary>
    Public Shared Function GetListeElementsMinerauxEvremex() As List(Of Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' No Obsolete or Regional test applies here, so obsolete mineral products are listed too.
        ' Errors are not caught.
        Return db.Produit.Where(Function(pr) pr.Code_user = CODE_TECHNICIEN_BASE AndAlso pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Statut <> 3 AndAlso pr.Mineral_carte = True).OrderBy(Function(pr) pr.Nom).ToList()
    End Function

    ''' <summary>
    ''' The technician's product made from the given mineral base and formula, or Nothing.
    ''' </summary>
    Public Shared Function GetProduitByFormule(codeBase As Integer, codeFormule As Integer) As Produit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' FirstOrDefault returns one row even when several products share the base and formula.
        ' With no OrderBy, which one comes back is not set by this code.
        Return db.Produit.Where(Function(pr) pr.Code_evremex_base = codeBase AndAlso pr.Code_evremex_formule = codeFormule AndAlso
                                    pr.Code_user = CODE_TECHNICIEN_BASE AndAlso pr.Code_region_user = CODE_REGION_BASE AndAlso pr.Statut <> 3).FirstOrDefault
    End Function

    ''' <summary>
    ''' Shows the mineral product in the lists again.
    ''' </summary>
    Public Shared Sub SetMineralAffiche(produit As Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The product must not be Nothing, since it is used without a check. The save is not
        ' caught, so its errors reach the caller.
        produit.Affiche = True
        db.SubmitChanges()
    End Sub

End Class
