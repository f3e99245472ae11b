''' <summary>
''' Edits categories through two fields: the category being edited, which the caller receives, and
''' the source category, which the data context tracks. CreateNewElement or OpenElement sets both
''' fields, so one of them must run before AjouterElement, ModifierElement or ModificationApportee.
''' Each save validates the edited category, copies it into the source and submits through the
''' shared db context. A failed submit is logged and the pending changes are discarded. Deletion
''' skips any category still referenced by products or national products and names it in a message.
''' Shared members supply lookup lists, fixed groups of category codes and the completion of
''' nutriment links for the category with code 0.
''' </summary>
Public Class CategorieViewModel
    Implements IViewModel
#Region "Variables"
    ''' <summary>
    ''' Edited category handed to the caller; edits stay here until a save copies them into the
    ''' source.
    ''' </summary>
    Dim _categorieEnCours As Categorie
    ''' <summary>
    ''' Category that is inserted or tracked by the context; after OpenElement it is the caller's
    ''' own instance, so saves change that instance in place.
    ''' </summary>
    Dim _categorieSource As Categorie

#End Region

    ''' <summary>
    ''' Delegates to the repository, passing sansInconnu through unchanged.
    ''' </summary>
    Public Shared ReadOnly Property GetListeElements(Optional sansInconnu As Boolean = False) As System.Collections.IList
        Get
            Return CategorieRepository.GetListeElements(sansInconnu)
        End Get
    End Property

    Private ReadOnly Property IViewModel_GetListeElements As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            ' The interface version always asks for the full list, with sansInconnu False.
            Return GetListeElements(False)
        End Get
    End Property

    Public Shared Function GetElementByCode(ByVal codeCategorie As Integer) As Categorie
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' SingleOrDefault gives Nothing when no category has the code and throws when several
            ' do; that exception and any query error are logged and also give Nothing.
            Dim carac = (From cat In db.Categorie Where cat.Code_categorie = codeCategorie Select cat).SingleOrDefault
            Return carac
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

#Region "Interface"
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' An invalid category returns False without touching the context.
        If _categorieEnCours.Valider() Then
            ' The code is assigned before the copy so that the inserted source carries it.
            _categorieEnCours.SetCodeCategorie()
            _categorieEnCours.Statut = 1
            ' The source, not the edited category, is queued for insert, so the caller's instance
            ' stays apart from the context.
            _categorieSource.CopyFrom(_categorieEnCours)
            db.Categorie.InsertOnSubmit(_categorieSource)
            Try
                db.SubmitChanges()
                ' Translations are stored only after a successful submit and only for these roles;
                ' Or evaluates all three flags.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_categorieEnCours.Code_categorie, _categorieEnCours.Nom, "CATEGORIE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ' Dropping the failed insert keeps it out of later SubmitChanges calls on the
                ' shared context.
                DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Validation takes True on this path, and the code is not reassigned, so the existing key
        ' is kept.
        If _categorieEnCours.Valider(True) Then
            _categorieEnCours.Statut = 2
            ' Copying into the tracked source is what SubmitChanges persists.
            _categorieSource.CopyFrom(_categorieEnCours)
            Try
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_categorieEnCours.Code_categorie, _categorieEnCours.Nom, "CATEGORIE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ' Only pending updates are reverted, matching what this path put on the context.
                DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    Public Function ChargerListeTypeCategorie() As List(Of TypeCategorie)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Sorted by name; an error returns Nothing rather than an empty list.
            Dim listeType As List(Of TypeCategorie) = (From cat In db.TypeCategorie
                                     Select cat Order By cat.Nom).ToList
            Return listeType
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' For a new element the comparison is against a blank Categorie, so any entered field
        ' counts as a change.
        Return Not _categorieEnCours.EstEgal(_categorieSource)
    End Function

    Public Function CreateNewElement() As Categorie
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Both fields are replaced, so any previously opened category is released.
        _categorieEnCours = New Categorie
        _categorieSource = New Categorie
        Return _categorieEnCours
    End Function

    Public Function OpenElement(ByVal elementChoisi As Categorie) As Categorie
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _categorieEnCours = New Categorie
        ' The caller's instance becomes the source and a fresh copy is edited, so the original
        ' keeps its values until a save.
        _categorieSource = elementChoisi
        _categorieEnCours.CopyFrom(_categorieSource)
        Return _categorieEnCours
    End Function

#End Region

    Public Function SupprimerTraduction(ByVal codeElement As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Removes every translation row for this code under the table name "Categorie" and
            ' commits at once, before the category delete is submitted.
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction Where ar.Code = codeElement And ar.Nom_table = "Categorie")
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With test True the method returns False at the first category that is still referenced and
    ''' shows no message; otherwise blocked categories are listed by name and the free ones are
    ''' deleted.
    ''' </summary>
    Public Function SupprimerElement(ByVal listeElements As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim idLigneAsupprimer As Integer
        Dim retourMsgProduit As String = ""
        Dim retourMsgProduitNational As String = ""
        Try
            'on parcourt la liste des catégories à supprimer
            For Each categ As Categorie In listeElements
                ' Reused as scratch for each item, so after the loop it holds a copy of the last
                ' category in the list.
                _categorieEnCours = New Categorie
                _categorieEnCours.CopyFrom(categ)

                ' National products are checked only when no product uses the category, so a
                ' category used by both appears only in the product message.
                idLigneAsupprimer = (From listeAtel In db.Produit Where listeAtel.Code_categorie = _categorieEnCours.Code_categorie).Count
                If (idLigneAsupprimer = 0) Then
                    idLigneAsupprimer = (From listeCrit In db.ProduitNational Where listeCrit.Code_categorie = _categorieEnCours.Code_categorie).Count
                    If (idLigneAsupprimer = 0) Then
                        ' A failed translation delete returns False before the final submit.
                        If Not SupprimerTraduction(_categorieEnCours.Code_categorie) Then
                            Return False
                        End If
                        db.Categorie.DeleteOnSubmit(categ)
                    Else
                        retourMsgProduitNational = retourMsgProduitNational & categ.Nom & vbCrLf
                        If (test) Then
                            Return False
                        End If
                    End If
                Else
                    retourMsgProduit = retourMsgProduit & categ.Nom & vbCrLf
                    If (test) Then
                        Return False
                    End If
                End If
            Next
            ' One submit commits every category delete queued in the loop; an exception here
            ' discards them all.
            db.SubmitChanges()
            If Not test Then
                ' Example: deleting A, used by a product, and B, unused, commits B and shows a
                ' message naming only A.
                If retourMsgProduit <> "" Or retourMsgProduitNational <> "" Then
                    Dim tampon As String = ""
                    If retourMsgProduit <> "" Then
                        tampon = TraitementChaines.Traduire("Impossible de supprimer categories : ") & vbCrLf & retourMsgProduit & vbCrLf & TraitementChaines.Traduire("un produit au moins travaille avec ces categories !") & vbCrLf
                    End If
                    If retourMsgProduitNational <> "" Then
                        tampon = tampon & TraitementChaines.Traduire("Impossible de supprimer categories : ") & vbCrLf & retourMsgProduitNational & vbCrLf & TraitementChaines.Traduire("un produit national au moins porte sur ces categories !") & ""
                    End If
                    FunctionsApplication.MsgBox(tampon, MsgBoxStyle.OkOnly)
                Else
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Suppression effectuée !"), MsgBoxStyle.OkOnly)
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Function ChargerListeIngestibilite() As List(Of Ingestibilite)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeType As List(Of Ingestibilite) = (From ing In db.Ingestibilite
                                     Select ing).ToList
            Return listeType
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Sub ValiderCategorieInconnu()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Nothing happens when no category with code 0 exists.
        Dim catInc = CategorieViewModel.GetElementByCode(0)
        If Not IsNothing(catInc) Then
            Try
                Dim listeTot = NutrimentModel.GetListeElements(True)
                Dim listeCat = (From ing In NutrimentCategorieRepository.GetListeElementsByCategorie(catInc.Code_categorie, True) Select ing.Code_nutriment).ToList
                ' The count comparison only skips the loop when the totals match; otherwise each
                ' nutriment missing from the links is added. Example: 10 nutriments and 8 linked
                ' codes add the 2 missing links.
                If listeTot.Count <> listeCat.Count Then
                    For Each elem As Nutriment In listeTot
                        If listeCat.Contains(elem.Code_nutriment) = False Then
                            'on ajoute l'element
                            NutrimentCategorieRepository.AjouterElement(elem.Code_nutriment, catInc.Code_categorie)
                        End If
                    Next
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End If
    End Sub

    Public Shared ReadOnly Property ListeCategoriesMSFI() As List(Of Integer)
        Get
            ' Each call builds a new list, so callers can change it without affecting other
            ' callers.
            Dim est As List(Of Integer) = (New List(Of Integer) From {3, 4, 5, 10}).ToList
            Return est
        End Get
    End Property
    Public Shared ReadOnly Property ListeCategoriesMineral() As List(Of Integer)
        Get
            Dim est As List(Of Integer) = (New List(Of Integer) From {9, 8}).ToList
            Return est
        End Get
    End Property

    Public Shared ReadOnly Property ListeCategoriesEtapeComplementation() As List(Of Integer)
        Get
            Dim est As List(Of Integer) = (New List(Of Integer) From {1, 2, 6, 7, 8, 9}).ToList
            Return est
        End Get
    End Property

    Public Shared ReadOnly Property ListeCategoriesAliments() As List(Of Integer)
        Get
            Dim est As List(Of Integer) = (New List(Of Integer) From {1, 2, 6, 7, 11}).ToList
            Return est
        End Get
    End Property

    ''' <summary>
    ''' The categories offered on the product sheet, as product categories with their ingestibility.
    ''' </summary>
    Public Shared Function GetListeElementsEntite() As List(Of Produits.Model.Categorie)
        Dim liste As New List(Of Produits.Model.Categorie)
        For Each cat As Categorie In GetListeElements(False)
            Dim ingestibilite As Produits.Model.Ingestibilite = Nothing
            ' The ingestibility model is built only when the related record is loaded; otherwise
            ' Nothing is passed.
            If Not IsNothing(cat.IngestibiliteX) Then ingestibilite = New Produits.Model.Ingestibilite(cat.Code_ingestibilite, cat.IngestibiliteX.NomTraduction, cat.IngestibiliteX.Valeur)
            ' The translated name is used rather than Nom.
            liste.Add(New Produits.Model.Categorie(cat.Code_categorie, cat.NomTraduction, cat.Ingestibilite, ingestibilite))
        Next
        Return liste
    End Function
End Class
