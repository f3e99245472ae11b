''' <summary>
''' Keeps two nutriments: _nutrimentSource is the object handed to the database, and
''' _nutrimentEnCours is the working copy the page edits. Changes reach the source only through
''' CopyFrom when saving.
''' </summary>
Public Class NutrimentViewModel
    Implements IViewModel

    Private _nutrimentEnCours As Nutriment
    Private _nutrimentSource As Nutriment

#Region "Fonctions de lecture"
    ''' <summary>
    ''' Nutriment affiché lorsque la page est ouverte, tout juste après l'avoir créé ou choisi dans la liste.
    ''' En cours de modification. Un seul existe à un moment donné.
    ''' </summary>
    Public ReadOnly Property GetNutrimentEnCours() As Nutriment
        Get
            Return _nutrimentEnCours
        End Get
    End Property

    ''' <summary>
    ''' retourne une liste des nutriments existants
    ''' </summary>
    Public Shared Function GetListeElements(Optional ByVal obsolete As Boolean = False) As List(Of Nutriment)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return NutrimentRepository.GetListeElements(obsolete)
    End Function

    ''' <summary>
    ''' The interface view always excludes obsolete nutriments.
    ''' </summary>
    Private ReadOnly Property GetListeElements1() As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements(False)
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Ajout d'un nouveau nutriment à la table NUTRIMENT
    ''' </summary>
    ''' <returns>True/False : nutriment ajouté ou échec de l'ajout</returns>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _nutrimentEnCours.Valider(False) Then
            ' assignation d'un code au nutriment
            _nutrimentEnCours.SetCodeNutriment()
            ' Status 1 marks a creation and ModifierElement sets 2, so the status records the last
            ' kind of save.
            _nutrimentEnCours.Statut = 1
            ' copie du contenu du nutriment créé dans la source
            _nutrimentSource.CopyFrom(_nutrimentEnCours)
            ' ajout du nutriment dans la base
            db.Nutriment.InsertOnSubmit(_nutrimentSource)
            Try
                db.SubmitChanges()
                ' Runs only after SubmitChanges succeeds, so the translation is keyed on the code
                ' the saved nutriment carries. Only these three roles write the translation.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then TraductionRepository.EnregistreDonneeTraduite(CStr(_nutrimentEnCours.Code_nutriment), _nutrimentEnCours.Nom, "NUTRIMENT", "")
                SauvegarderCategories()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                DiscardInsertsAndDeletes()
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sauvegarde les changements effectués sur le nutriment en cours
    ''' </summary>
    ''' <returns>True/False modification enregistrée ou non</returns>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _nutrimentEnCours.Valider(True) Then
            _nutrimentEnCours.Statut = 2
            ' After OpenNutriment the source is the chosen nutriment itself, so copying the edits
            ' into it is what SubmitChanges saves.
            _nutrimentSource.CopyFrom(_nutrimentEnCours)
            Try
                ' la modification est dans la table des nutriments
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then TraductionRepository.EnregistreDonneeTraduite(CStr(_nutrimentEnCours.Code_nutriment), _nutrimentEnCours.Nom, "NUTRIMENT", "")
                SauvegarderCategories()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                DiscardUpdates()
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Suppression d'un nutriment de la base
    ''' </summary>
    ''' <param name="listeNutriments">liste contenant les identifiants des nutriments à supprimer</param>
    ''' <returns>True/False la suppression réussit ou non</returns>
    Public Function SupprimerElement(ByVal listeNutriments As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Nothing is deleted until the single SubmitChanges after the loop. A nutriment used in a
        ' product is only reported, never queued.
        Dim nbOccurence As Integer
        Dim listeImpossible = ""
        Dim listeNational = ""
        Try
            ' Each item must be a Nutriment; any other type throws, and the catch returns False.
            For Each nutr As Nutriment In listeNutriments
                ' suppression des catégories
                ' suppression de l'enregistrement dans la table des nutriments traduits
                _nutrimentEnCours = New Nutriment
                _nutrimentEnCours.CopyFrom(nutr)

                ' vérification que le nutriment n'est pas un nutriment national
                nbOccurence = (From listePrN As NutrimentProduitNational In db.NutrimentProduitNational Where listePrN.Code_nutriment = _nutrimentEnCours.Code_nutriment).Count
                ' National use is checked first, so a nutriment in both kinds of product appears
                ' only in the national list.
                If nbOccurence = 0 Then

                    ' vérifification que le nutriment n'est pas un nutriment régional
                    nbOccurence = (From listePrR As NutrimentProduitRegional In db.NutrimentProduitRegional Where listePrR.Code_nutriment = _nutrimentEnCours.Code_nutriment).Count
                    If nbOccurence = 0 Then
                        SupprimerCategories()
                        SupprimerTraduction(_nutrimentEnCours.Code_nutriment)
                        ' suppression des enregistrements dans la table nutriments
                        db.Nutriment.DeleteOnSubmit(nutr)
                    Else
                        ' ajout du nom du nutriment à la listeImpossible
                        listeImpossible = listeImpossible & nutr.Nom & Chr(13)
                        ' In test mode the first blocked nutriment stops the loop. Nothing
                        ' converts to False in a Boolean function.
                        If test Then DiscardInsertsAndDeletes() : Return Nothing
                    End If
                Else
                    ' ajout du nom du nutriment à la listeImpossible
                    listeNational = listeNational & nutr.Nom & Chr(13)
                    If test Then DiscardInsertsAndDeletes() : Return Nothing
                End If

            Next
            db.SubmitChanges()

            ' Test mode returns before any message box is shown.
            If test Then Return True

            ' envoi d'un message en fin de traitement
            If listeImpossible <> "" Or listeNational <> "" Then
                Dim phraseMessage = ""
                If listeImpossible <> "" Then
                    phraseMessage = Traduire("Impossible de supprimer nutriments : ") & Chr(13) & listeImpossible & Chr(13) & Traduire("il figure au moins dans un produit !") & Chr(13)
                End If
                If listeNational <> "" Then
                    phraseMessage = phraseMessage & Traduire("Impossible de supprimer nutriments : ") & Chr(13) & listeNational & Chr(13) & Traduire("il figure au moins dans un produit national !")
                End If
                MsgBox(phraseMessage)
            Else
                MsgBox(Traduire("Suppression effectuée !"))
            End If
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

#Region "Categorie"
    ''' <summary>
    ''' chargement de la liste des catégories affectées au nutriment en cours
    ''' </summary>
    ''' <returns>listeCategories à ajouter au nutriment</returns>
    Public Function ChargerListeCategories() As List(Of Categorie)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            _nutrimentSource.ListeCategories = New List(Of Categorie)
            _nutrimentEnCours.ListeCategories = New List(Of Categorie)

            ' chargement de la liste de toutes les catégories 
            Dim listeCategorie = CategorieViewModel.GetListeElements
            ' chargement des catégories du nutriment 
            Dim listeCategoriesSelectionnes As New List(Of Integer)
            Dim listeSelect = NutrimentCategorieRepository.GetListeElementsByNutriment(_nutrimentSource.Code_nutriment)
            ' Without links the list stays empty, not Nothing, so Contains below is always safe to
            ' call.
            If listeSelect.Count > 0 Then listeCategoriesSelectionnes = listeSelect.ToList

            ' mise à jour des select des catégories 
            For Each itemcategorie In listeCategorie
                ' Category 0 is always selected and, below, made inactive, so the user cannot
                ' remove it.
                If listeCategoriesSelectionnes.Contains(itemcategorie.Code_categorie) Or itemcategorie.Code_categorie = 0 Then
                    itemcategorie.Etat.EstSelectionne = True
                    _nutrimentSource.ListeCategories.Add(itemcategorie)
                    _nutrimentEnCours.ListeCategories.Add(itemcategorie)
                Else
                    itemcategorie.Etat.EstSelectionne = False
                End If
                If itemcategorie.Code_categorie = 0 Then
                    itemcategorie.Etat.EstActive = False
                Else
                    itemcategorie.Etat.EstActive = True
                End If
            Next
            Return CType(listeCategorie, List(Of Categorie))
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sauvegarde des catégories dans la table NUTRIMENT_CATEGORIE, modification ou insertion 
    ''' </summary>
    Public Sub SauvegarderCategories()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        NutrimentCategorieRepository.SauvegarderCategories(_nutrimentEnCours.Code_nutriment, _nutrimentEnCours.ListeCategories)
    End Sub


    ''' <summary>
    ''' Suppression des catégories du nutriment en cours
    ''' </summary>
    Public Sub SupprimerCategories()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        NutrimentCategorieRepository.SupprimerCategories(_nutrimentEnCours.Code_nutriment)
    End Sub

#End Region


    ''' <summary>
    ''' permet de savoir si le nutriment à été modifié
    ''' </summary>
    ''' <returns>True si modification de nutriment en cours</returns>
    Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return Not (_nutrimentEnCours.EstEgal(_nutrimentSource))
    End Function


    ''' <summary>
    ''' Préparation du nouveau nutriment créé
    ''' </summary>
    ''' <returns>nutriment quasiment vide à remplir</returns>
    Public Function CreateNewNutriment() As Nutriment
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _nutrimentEnCours = New Nutriment
        _nutrimentSource = New Nutriment

        _nutrimentSource.SetDosageOrganique()
        _nutrimentEnCours.SetDosageOrganique()
        Return _nutrimentEnCours
    End Function

    ''' <summary>
    ''' Ouverture d'un nutriment existant et préparation de l'affichage
    ''' </summary>
    ''' <param name="nutrimentChoisi">nutriment à ouvrir</param>
    Public Function OpenNutriment(nutrimentChoisi As Nutriment) As Nutriment
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _nutrimentEnCours = New Nutriment
        ' The chosen nutriment is used as is, not copied, so a save changes the caller's instance.
        _nutrimentSource = nutrimentChoisi

        ' Run on the source before copying, so both objects start identical and
        ' ModificationApportee reports False until an edit.
        _nutrimentSource.SetDosageOrganique()
        ' copie des éléments dans _nutrimentEnCours
        _nutrimentEnCours.CopyFrom(_nutrimentSource)

        Return _nutrimentEnCours
    End Function


#Region "traduction"

    ''' <summary>
    ''' Suppression de la traduction du nutriment en cours, si elle existe
    ''' </summary>
    ''' <param name="codeNutriment">code du nutriment dont la traduction est à détruire</param>
    ''' <returns>True/False : traduction supprimée ou échec de suppression</returns>
    Function SupprimerTraduction(ByVal codeNutriment As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return TraductionRepository.SupprimerTraduction(codeNutriment, "NUTRIMENT", "")
    End Function
#End Region


    ''' <summary>
    ''' Acts only on the active category with the given code. Category 0 is never active, so it is
    ''' never added or removed here.
    ''' </summary>
    Public Function RafraichitListeCategories(listeSource As List(Of Categorie), code As Integer) As List(Of Categorie)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' mise à jour de la liste des catégories du nutriment en cours
        For Each itemRacev As Categorie In listeSource
            If itemRacev.Code_categorie = code And itemRacev.Etat.EstActive Then
                If itemRacev.Etat.EstSelectionne Then
                    _nutrimentEnCours.ListeCategories.Add(itemRacev)
                Else
                    _nutrimentEnCours.ListeCategories.Remove(itemRacev)
                End If
            End If
        Next
        Return listeSource
    End Function

End Class
