''' <summary>
''' Reads national products from the database by name, code or country, and deletes one national
''' product together with the data attached to it. Each read fills in a missing (negative) country
''' code with Declarations.CODE_PAYS_BASE. Some methods open a short-lived Basesandeasy context,
''' while others query the shared Declarations.db context, so the entities they return belong to
''' different contexts. SupprimerProduit first calls SupprimerNutriments and then
''' SupprimerParametresMineraux. Only when both succeed does it queue the product deletion, re-point
''' the regional and field products that originated from it, and commit once. Read failures are
''' logged and reported as Nothing or as an empty list.
''' </summary>
Public Class ProduitNationalRepository

#Region "GetListeElementByNom"

   ''' <summary>
   ''' Retourne le produit national portant le nom passé en argument.
   ''' </summary>
   ''' <param name="nom">Le nom de l'élément.</param>
   ''' <returns>Un objet ProduitNational.</returns>
   Public Shared Function GetListeElementByNom(ByVal nom As String, Optional ByVal codePays As Integer = -1) As ProduitNational

      Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

      Try
         ' Only negative codes are replaced, so the default -1 becomes CODE_PAYS_BASE, while an
         ' explicit 0 is queried literally as country 0.
         If codePays < 0 Then
            codePays = Declarations.CODE_PAYS_BASE
         End If

         ' The context is disposed when the Using block ends, so the returned entity is detached
         ' from any live context.
         Using db As New Basesandeasy()

            ' SingleOrDefault gives Nothing when no row matches both name and country; two or more
            ' matches throw, the Catch below turns that into Nothing, and callers therefore cannot
            ' tell an absent product from an ambiguous one.
            Dim result = (From
                              source In db.ProduitNational
                          Where source.Nom = nom And source.Code_pays = codePays
                          Select source).SingleOrDefault _
         ()

            Return result

         End Using

      Catch exception As Exception
         ' The exception is logged with the current method and is not rethrown; the caller only
         ' sees Nothing.
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
         Return Nothing
      End Try

   End Function

#End Region

#Region "GetListeElementByCode"

   ''' <summary>
   ''' Retourne le produit national portant le code passé en argument.
   ''' </summary>
   ''' <param name="codeProduitNational">Le code de l'élément.</param>
   ''' <returns>Un objet ProduitNational.</returns>
   Public Shared Function GetListeElementByCode(ByVal codeProduitNational As Integer, Optional ByVal codePays As Integer = -1) As ProduitNational

      Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

      Try
         If codePays < 0 Then
            codePays = Declarations.CODE_PAYS_BASE
         End If

         ' This queries the shared Declarations.db instead of a new context, so the result stays
         ' attached to that shared context; the same single-match rule as the lookup by name
         ' applies.
         Return (From source In Declarations.db.ProduitNational
                 Where source.Code_produit_national = codeProduitNational _
                       And source.Code_pays = codePays
                 Select source).SingleOrDefault _
         ()
      Catch exception As Exception
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
         Return Nothing
      End Try

   End Function

#End Region

#Region "GetListeElementsSaufEvremex"

   ''' <summary>
   ''' Retourne l'ensemble des produits nationaux (sauf evremex) pour le pays passé en argument.
   ''' </summary>
   ''' <param name="codePays">Le code du pays.</param>
   ''' <returns>Une List(Of ProduitNational).</returns>
   Public Shared Function GetListeElementsSaufEvremex(Optional ByVal codePays As Integer = -1) As List(Of ProduitNational)

      Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

      Try
         ' Same default as the other reads: -1 gives CODE_PAYS_BASE, and the query then keeps only
         ' rows whose Mineral_carte is False.
         If codePays < 0 Then
            codePays = Declarations.CODE_PAYS_BASE
         End If

         ' Rows with Mineral_carte set are the evremex products excluded here.
         Return (From source In Declarations.db.ProduitNational
                 Where source.Code_pays = codePays _
                       And source.Mineral_carte = False
                 Select source).ToList()

      Catch exception As Exception
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
         ' On failure an empty list is returned rather than Nothing, so callers can iterate
         ' without a null check, but an error looks the same as a country with no products.
         Return New List(Of ProduitNational)
      End Try

   End Function

#End Region

#Region "GetListeAllElements"

   ''' <summary>
   ''' Retourne l'ensemble des produits nationaux pour le pays passé en argument.
   ''' </summary>
   ''' <returns>Une List(Of ProduitNational).</returns>
   Public Shared Function GetListeAllElements(Optional ByVal codePays As Integer = -1) As List(Of ProduitNational)

      Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

      Try

         Using db As New Basesandeasy()

            ' Unlike GetListeElementsSaufEvremex, there is no Mineral_carte filter, so rows with
            ' Mineral_carte set are included too.
            If codePays < 0 Then
               codePays = Declarations.CODE_PAYS_BASE
            End If

            Return (From source In db.ProduitNational
                    Where source.Code_pays = codePays _
                    Select source).ToList()

         End Using

      Catch exception As Exception
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
         Return New List(Of ProduitNational)
      End Try

   End Function

#End Region

#Region "GetListeElements"

   ''' <summary>
   ''' Retourne la liste des produits nationaux selon les options passées en argument.
   ''' </summary>
   ''' <returns>Une List(Of ProduitNational).</returns>
   Public Shared Function GetListeElements(ByVal obsolete As Boolean, _
                                           Optional ByVal toutesLesMarques As Boolean = False, _
                                           Optional ByVal inconnu As Boolean = False, _
                                           Optional ByVal mineraux As Boolean = False) As List(Of ProduitNational)

      ' No country parameter is taken; every branch is fixed to CODE_PAYS_BASE and sorted by Nom.
      Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

      Try

         ' The two flags pick one of four queries: toutesLesMarques drops the brand filter, and
         ' obsolete keeps obsolete rows. mineraux is compared for equality with Mineral_carte, so
         ' False returns only non-mineral rows and True returns only mineral rows, never both.
         If toutesLesMarques Then
            'en cas de "mineral carte", les produits origenials appartiennent à "inconnu" pays=0 et marque=0

            If obsolete Then
               'tout afficher

               Return (From prod In Declarations.db.ProduitNational
                       Where prod.Code_pays = Declarations.CODE_PAYS_BASE _
                             And prod.Mineral_carte = mineraux
                       Select prod _
                       Order By prod.Nom).ToList()
            Else
               'tout sauf obsolete

               Return (From prod In Declarations.db.ProduitNational
                       Where Not prod.Obsolete _
                             And prod.Code_pays = Declarations.CODE_PAYS_BASE _
                             And prod.Mineral_carte = mineraux
                       Select prod _
                       Order By prod.Nom).ToList()
            End If
         Else
            ' Without toutesLesMarques, only brand CODE_MARQUE_DEFAUT or brand 0 pass; for
            ' example, a product with Code_marque 5 is dropped unless 5 is the default brand.
            If obsolete Then
               'tout afficher

               Return (From prod In Declarations.db.ProduitNational
                       Where (prod.Code_pays = Declarations.CODE_PAYS_BASE _
                             And prod.Mineral_carte = mineraux) _
                             And (prod.Code_marque = Declarations.CODE_MARQUE_DEFAUT _
                             Or prod.Code_marque = 0)
                       Select prod _
                       Order By prod.Nom).ToList()
            Else
               'tout sauf obsolete

               Return (From prod In Declarations.db.ProduitNational
                       Where (Not prod.Obsolete _
                              And (prod.Code_marque = Declarations.CODE_MARQUE_DEFAUT _
                              Or prod.Code_marque = 0)) _
                             And prod.Code_pays = Declarations.CODE_PAYS_BASE _
                             And prod.Mineral_carte = mineraux
                       Select prod _
                       Order By prod.Nom).ToList()
            End If

         End If

      Catch exception As Exception
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
         ' This method returns Nothing on failure, whereas GetListeElementsSaufEvremex and
         ' GetListeAllElements return an empty list, so its callers must check for Nothing.
         Return Nothing
      End Try

   End Function

#End Region

#Region "SupprimerProduit"

   ''' <summary>
   ''' Supprimer from Nutriments espèces où code produit = paramètre
   ''' </summary>
   ''' <param name="codeProduit">Le code du produit.</param>
   ''' <param name="codePays">Le code du pays</param>
   Public Shared Sub SupprimerProduit(ByVal codeProduit As Integer, ByVal codePays As Integer)

      Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

      Try

         ' The product deletion and the origin resets below are all tracked by this context and
         ' written together by the single SubmitChanges at the end.
         Using db As New Basesandeasy

            Dim produit As ProduitNational = (From source In db.ProduitNational
                     Where source.Code_produit_national = codeProduit _
                           And source.Code_pays = codePays
                     Select source).SingleOrDefault()

            ' If no product matches code and country, the method returns without deleting or
            ' changing anything.
            If IsNothing(produit) Then
               Exit Sub
            Else
               'Supprimer si les nutriments ont pu être supprimés.
               If SupprimerNutriments(codeProduit, codePays) AndAlso _
                  SupprimerParametresMineraux(codeProduit, codePays) Then

                  ' AndAlso means the mineral parameters are only deleted after the nutrients
                  ' succeed; both helpers commit through their own contexts before this point.
                  ' DeleteOnSubmit only queues the row, and the Exit Sub on failure skips
                  ' SubmitChanges, so the product and the origin links stay in place.
                  db.ProduitNational.DeleteOnSubmit(produit)

               Else
                  Exit Sub
               End If

            End If

            'Transférer le code du produit national dans produit régional
            '                Si origine = N (code_produit_orig) et origine = N (code_entité_orig)
            Dim produitRegionals As List(Of ProduitRegional) = (From source In db.ProduitRegional
                                                                 Where source.Origine = "N" _
                                                                       And source.Code_produit_orig = codeProduit _
                                                                       And source.Code_entite_orig = codePays
                                                                 Select source).ToList()

            'Actualiser la provenance du produitRegional => R
            For Each pr As ProduitRegional In produitRegionals
               ' Regional products copied from this national product (Origine "N" with matching
               ' code and country) lose both origin references and are marked "R", so nothing
               ' points at the removed key.
               pr.Code_produit_orig = Nothing
               pr.Code_entite_orig = Nothing
               pr.Origine = "R"
            Next

            'Transférer le code du produit national dans produit terrain
            '                Si origine = N (code_produit_orig) et origine = N (code_entité_orig)
            Dim produitTerrain As List(Of Produit) = (From source In db.Produit
                                                       Where source.Origine = "N" _
                                                       And source.Code_produit_orig = codeProduit _
                                                       And source.Code_entite_orig = codePays
                                                       Select source).ToList()

            'Actualiser la provenance du produitTerrain => T
            For Each pt As Produit In produitTerrain
               ' Field products with the same national origin are handled the same way, but are
               ' marked "T".
               pt.Code_produit_orig = Nothing
               pt.Code_entite_orig = Nothing
               pt.Origine = "T"
            Next

            ' This one commit applies the queued product deletion and every origin change; if it
            ' throws, none of this context's changes are written.
            db.SubmitChanges()

         End Using

      Catch exception As Exception
         ' Errors are only logged; the Sub gives the caller no signal of failure.
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
      End Try

   End Sub

#End Region

#Region "SupprimerNutriments"

   ''' <summary>
   ''' Deletes every nutrient row for the product and country in its own context and commits
   ''' immediately. It returns True on success, including when there was no row to delete; on an
   ''' exception it logs, calls GestionBase.DiscardInsertsAndDeletes and returns False.
   ''' </summary>
   Private Shared Function SupprimerNutriments(ByVal codeProduit As Integer, ByVal codePays As Integer) As Boolean

      Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

      Try

         Using db As New Basesandeasy

            ' DeleteAllOnSubmit receives the query and queues each matching row; nothing leaves
            ' the database until SubmitChanges on the next line.
            db.NutrimentProduitNational.DeleteAllOnSubmit(From ar In db.NutrimentProduitNational
                                                          Where ar.Code_produit_national = codeProduit _
                                                                And ar.Code_pays = codePays)
            db.SubmitChanges()
         End Using

         Return True
      Catch exception As Exception
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
         GestionBase.DiscardInsertsAndDeletes()
         Return False
      End Try

   End Function

#End Region

#Region "SupprimerParametresMineraux"

   ''' <summary>
   ''' Deletes the mineral objectives, then the fodder types, through ParametresMineralRepository,
   ''' and reports whether both steps succeeded.
   ''' </summary>
   Private Shared Function SupprimerParametresMineraux(ByVal codeProduit As Integer, ByVal codePays As Integer) As Boolean

      Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

      Try

         ' When the objectives step returns False, the fodder types are left untouched, and the
         ' False goes back to SupprimerProduit, which then keeps the product.
         If Produits.Repository.ParametresMineralRepository.SupprimerObjectifsProduitNational(codeProduit, codePays) _
            = False Then

            Return False

         End If

         ' Once the objectives are gone, the overall result is whatever the fodder-type deletion
         ' returns.
         Return Produits.Repository.ParametresMineralRepository.SupprimerTypesFourrageProduitNational(codeProduit, codePays)

      Catch exception As Exception
         Logger.ErrorMessage(exception, System.Reflection.MethodInfo.GetCurrentMethod())
         ' This catches exceptions thrown by either repository call and handles them like
         ' SupprimerNutriments does: log, discard pending inserts and deletes, return False.
         GestionBase.DiscardInsertsAndDeletes()
         Return False
      End Try

   End Function

#End Region

End Class
