' Holds the data behind the Evremex formula grid. It loads formulas, bases, nutrients, usage
' modes, presentations, national products and mixes from the repository, then joins them into one
' EvremexLigne per formula and turns those lines into a DataTable for display. InitModel must run
' first, because every other member reads the loaded lists. An import builds a second set of
' lines, ListeLignesFichier, from file rows and marks the model modified when any line is kept.
' EnregistrerModifications writes those lines back in a fixed order, and ValiderModifications asks
' the user to save, discard or cancel before an export or a close.
Imports LansaTro.Evremex.Repository

Namespace Evremex.Model
    Public Class EvremexFormulesModel

        ''' <summary>
        ''' Injected data access, used by every loader and save step except the atelier and regional
        ''' nutrient loaders, which go through shared accessors.
        ''' </summary>
        Private _repository As IEvremexRepository

        ''' <summary>
        ''' Raised after the grid lines are rebuilt from the repository: by InitModel, and by
        ''' ValiderModifications when the user discards changes.
        ''' </summary>
        Public Event DataGridLoadedFromBase()
        ''' <summary>
        ''' Raised after a file import succeeds, even when no imported line was kept.
        ''' </summary>
        Public Event DataGridLoadedFromFile()

        'Liste pour construction tableau
        Dim _listeEntete As EvremexLigne
        Dim _listeBases As List(Of Base)
        Public Property ListeBases() As List(Of Base)
            Get
                Return _listeBases
            End Get
            Set(value As List(Of Base))
                _listeBases = value
            End Set
        End Property
        Dim _listeFormules As List(Of Formule)
        Public Property ListeFormules() As List(Of Formule)
            Get
                Return _listeFormules
            End Get
            Set(value As List(Of Formule))
                _listeFormules = value
            End Set
        End Property
        ''' <summary>
        ''' Master nutrient list. It sets the order of nutrient columns in ChargerData and the order
        ''' in which each line's nutrient values are built and read.
        ''' </summary>
        Dim _listeNutrimentsComplet As List(Of LansaTro.Nutriment)
        Public Property ListeNutrimentsComplet() As List(Of LansaTro.Nutriment)
            Get
                Return _listeNutrimentsComplet
            End Get
            Set(value As List(Of LansaTro.Nutriment))
                _listeNutrimentsComplet = value
            End Set
        End Property
        ''' <summary>
        ''' Stored per-formula nutrient values, matched to a formula by base code, formula code and
        ''' nutrient code.
        ''' </summary>
        Dim _listeNutriments As List(Of Nutriment)
        Public Property ListeNutriments() As List(Of Nutriment)
            Get
                Return _listeNutriments
            End Get
            Set(value As List(Of Nutriment))
                _listeNutriments = value
            End Set
        End Property
        Dim _listeModesEmploie As List(Of ModeEmploi)
        Public Property ListeModesEmploie() As List(Of ModeEmploi)
            Get
                Return _listeModesEmploie
            End Get
            Set(value As List(Of ModeEmploi))
                _listeModesEmploie = value
            End Set
        End Property
        Dim _listeAteliers As List(Of Atelier)
        Public Property ListeAteliers() As List(Of Atelier)
            Get
                Return _listeAteliers
            End Get
            Set(value As List(Of Atelier))
                _listeAteliers = value
            End Set
        End Property
        Dim _listePresentations As List(Of Presentation)
        Public Property ListePresentations() As List(Of Presentation)
            Get
                Return _listePresentations
            End Get
            Set(value As List(Of Presentation))
                _listePresentations = value
            End Set
        End Property
        Dim _listeProduitsNationaux As List(Of ProduitSnapshot)
        Public Property ListeProduitsNationaux() As List(Of ProduitSnapshot)
            Get
                Return _listeProduitsNationaux
            End Get
            Set(value As List(Of ProduitSnapshot))
                _listeProduitsNationaux = value
            End Set
        End Property
        Dim _ListeNutrimentsEvremex As List(Of NutrimentModuleRegional)
        Public Property ListeNutrimentsEvremex() As List(Of NutrimentModuleRegional)
            Get
                Return _ListeNutrimentsEvremex
            End Get
            Set(value As List(Of NutrimentModuleRegional))
                _ListeNutrimentsEvremex = value
            End Set
        End Property
        Dim _ListeMixes As List(Of Mix)
        Public Property ListeMixes() As List(Of Mix)
            Get
                Return _ListeMixes
            End Get
            Set(value As List(Of Mix))
                _ListeMixes = value
            End Set
        End Property
        ''' <summary>
        ''' Lines built from the repository and sorted by name. They are shown when ChargerData is
        ''' called with fromFile False and are the ones exported.
        ''' </summary>
        Dim _listeLignes As List(Of EvremexLigne)
        Public Property ListeLignes() As List(Of EvremexLigne)
            Get
                Return _listeLignes
            End Get
            Set(value As List(Of EvremexLigne))
                _listeLignes = value
            End Set
        End Property

        ''' <summary>
        ''' Lines built from the last import. These are the only lines that EnregistrerModifications
        ''' writes.
        ''' </summary>
        Dim _listeLignesFichier As List(Of EvremexLigne)
        Public Property ListeLignesFichier() As List(Of EvremexLigne)
            Get
                Return _listeLignesFichier
            End Get
            Set(value As List(Of EvremexLigne))
                _listeLignesFichier = value
            End Set
        End Property

        ''' <summary>
        ''' Set only when an import keeps at least one line. Cleared after a successful save or when
        ''' the user discards changes.
        ''' </summary>
        Dim _ModificationApportee As Boolean = False
        Public Property ModificationApportee() As Boolean
            Get
                Return _ModificationApportee
            End Get
            Set(value As Boolean)
                _ModificationApportee = value
            End Set
        End Property

        ''' <summary>
        ''' Formulas created during an import because no stored formula had the same base and mix
        ''' code. They are passed to EnregistreListeProduits so they can be inserted.
        ''' </summary>
        Dim _listeFormulesAAjouter As List(Of Formule)
        Public Property ListeFormulesAAjouter() As List(Of Formule)
            Get
                Return _listeFormulesAAjouter
            End Get
            Set(value As List(Of Formule))
                _listeFormulesAAjouter = value
            End Set
        End Property

        ''' <summary>
        ''' Only stores the repository. Nothing is loaded until InitModel is called.
        ''' </summary>
        Public Sub New(ByVal repository As IEvremexRepository)
            Me._repository = repository
        End Sub

        ''' <summary>
        ''' Order matters here: the lines are built from the loaded lists, and the event tells the
        ''' view the grid data is ready.
        ''' </summary>
        Public Sub InitModel()
            ChargerListes()
            GenererTableauEvremex()
            RaiseEvent DataGridLoadedFromBase()
        End Sub

        ''' <summary>
        ''' Every list must be loaded before GenererTableauEvremex, because GenererLigneEvremex
        ''' reads all of them for each formula.
        ''' </summary>
        Private Sub ChargerListes()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ChargerListeFormules()
            ChargerListeBases()
            ChargerListeNutriments()
            ChargerListeModesEmploi()
            ChargerListePresentations()
            ChargerListeProduitsNationaux()
            ChargerListeNutrimentsEvremex()
            ChargerListeMixes()
        End Sub

        Private Sub ChargerListeFormules()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ListeFormules = _repository.FormuleRepository.ChargerListeFormules()
        End Sub

        Private Sub ChargerListeNutriments()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ' Two different lists: the master nutrient definitions, and the stored values per
            ' formula.
            ListeNutrimentsComplet = _repository.NutrimentsRepository.GetListeNutriments()
            ListeNutriments = _repository.NutrimentsRepository.GetListeNutrimentsValeurs()
        End Sub

        Private Sub ChargerListeBases()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ListeBases = _repository.BaseRepository.GetListeBases()
        End Sub

        Private Sub ChargerListeModesEmploi()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ListeModesEmploie = _repository.FormuleRepository.ChargerListeModesEmploi()
            ' Ateliers come from a shared accessor, not from the injected repository. They define
            ' the usage-mode columns and the per-line mode entries.
            ListeAteliers = AtelierRepository.GetListeElementsEvremex
        End Sub

        Private Sub ChargerListePresentations()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ListePresentations = _repository.PresentationRepository.GetListePresentation()
        End Sub

        Private Sub ChargerListeProduitsNationaux()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ListeProduitsNationaux = _repository.ProduitRepository.ChargerListeProduits()
        End Sub

        Private Sub ChargerListeNutrimentsEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ' Regional nutrient rows supply the unit name and display order for each nutrient, and
            ' are read through a shared accessor.
            ListeNutrimentsEvremex = LansaTro.BaseRepository.EvremexFormulesRepositiry.ChargerListeNutrimentsModuleEvremex()
        End Sub

        Private Sub ChargerListeMixes()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ListeMixes = _repository.FormuleRepository.GetListMixes
        End Sub

        ''' <summary>
        ''' Formulas whose line cannot be built (GenererLigneEvremex returns Nothing) are left out
        ''' of the grid. The rest are sorted by Nom.
        ''' </summary>
        Private Sub GenererTableauEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            Me._listeEntete = GenererLigneEvremex(New Formule())

            ListeLignes = New List(Of EvremexLigne)
            For Each Formule As Formule In ListeFormules
                Dim ligne As EvremexLigne = GenererLigneEvremex(Formule)
                If Not IsNothing(ligne) Then ListeLignes.Add(ligne)
            Next
            ListeLignes = (From x As EvremexLigne In ListeLignes
                    Order By x.Nom).ToList()
        End Sub

        ''' <summary>
        ''' Joins one formula with the loaded lists. Any exception during the join is caught and the
        ''' formula yields Nothing. Each line gets one or more nutrient entries for every master
        ''' nutrient and one or more mode entries for every atelier, in master order, so its values
        ''' line up with the columns built in ChargerData.
        ''' </summary>
        Private Function GenererLigneEvremex(ByVal formule As Formule) As EvremexLigne
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            Try
                Dim ligne As New EvremexLigne() With {.Formule = formule}

                'Base
                For Each base As Base In ListeBases
                    ' The first base whose code matches is kept. If none matches, Base stays
                    ' Nothing.
                    If formule.CodeBase = base.Code Then
                        ligne.Base = base
                        Exit For
                    End If
                Next

                ligne.Nom = formule.Nom

                'Liste des nutriments
                ligne.ListeNutriments = New List(Of Nutriment)
                For Each nutriment As LansaTro.Nutriment In ListeNutrimentsComplet
                    Dim existe As Boolean = False

                    'Retrouver infos dans table cm_nutriment_module_regional
                    Dim nutrimentEvremex As NutrimentModuleRegional = Nothing
                    For Each nut As NutrimentModuleRegional In ListeNutrimentsEvremex
                        ' There is no Exit For here, so the last matching regional row wins. If
                        ' none match, nutrimentEvremex stays Nothing, the unit lookup below
                        ' throws, and the catch drops this formula from the grid.
                        If nut.Code_nutriment = nutriment.Code_nutriment Then nutrimentEvremex = nut
                    Next

                    'Retrouver les infos
                    For Each nut As Nutriment In ListeNutriments
                        'Recopier nutriment spécifique de la formule
                        If nut.CodeBase = formule.CodeBase And nut.CodeFormule = formule.CodeFormule And
                            nut.CodeNutriment = nutriment.Code_nutriment Then
                            ligne.ListeNutriments.Add(nut)
                            existe = True
                        End If
                    Next

                    'Créer un nutriment spécifique à la formule
                    If existe = False Then
                        ' A placeholder with no value keeps the nutrient's position in the row.
                        ' Its unit and display order come from the regional row found above.
                        Dim nut As New Nutriment() With {
                            .CodeBase = formule.CodeBase, .CodeFormule = formule.CodeFormule,
                            .CodeNutriment = nutriment.Code_nutriment,
                            .Valeur = Nothing,
                            .Nom = nutriment.NomTraduction,
                            .NomUnite = nutrimentEvremex.Unite_mesureX.NomTraduction,
                            .OrdreAffichage = nutrimentEvremex.Ordre_affichage}
                        ligne.ListeNutriments.Add(nut)
                    End If
                Next

                'Modes d'emploi
                ligne.ListeModeEmploie = New List(Of ModeEmploi)
                ' Same pattern as the nutrients: stored modes for this formula and atelier are
                ' copied, and a placeholder with no value fills each atelier that has none.
                For Each atelier As Atelier In ListeAteliers
                    Dim existe As Boolean = False
                    For Each mode As ModeEmploi In ListeModesEmploie
                        'Retrouver les infos
                        If mode.CodeBase = formule.CodeBase And mode.CodeFormule = formule.CodeFormule And
                            mode.CodeAtelier = atelier.Code_atelier Then
                            ligne.ListeModeEmploie.Add(mode)
                            existe = True
                        End If
                    Next

                    'Créer un mode d'emploi spécifique à la formule
                    If existe = False Then
                        Dim mode As New ModeEmploi() With {
                            .CodeBase = formule.CodeBase, .CodeFormule = formule.CodeFormule,
                            .CodeAtelier = atelier.Code_atelier,
                            .Valeur = Nothing}
                        ligne.ListeModeEmploie.Add(mode)
                    End If
                Next

                'Type de présentation
                For Each presentation As Presentation In _listePresentations
                    If presentation.Code = formule.CodePresentation Then
                        ligne.Presentation = presentation
                        Exit For
                    End If
                Next

                'Produit
                For Each produit As ProduitSnapshot In ListeProduitsNationaux
                    If produit.CodeBase = formule.CodeBase And produit.CodeFormule = formule.CodeFormule Then
                        ligne.Produit = produit
                    End If
                Next

                'Liste des mix
                ligne.ListeMixes = New List(Of Mix)
                ' Every line gets all loaded mixes, not only the formula's own mixes.
                For Each mix As Mix In ListeMixes
                    ligne.ListeMixes.Add(mix)
                Next

                Return ligne
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Export runs only if ValiderModifications returns True, so pending import changes are
        ''' saved or discarded first. The repository lines are exported, not the imported ones.
        ''' </summary>
        Friend Sub ExporterFichier()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            If Me.ValiderModifications Then
                Dim export As New EvremexExport(Me.ListeLignes, Me._ListeMixes, Me._listeEntete, Me._listeBases,
                                     Me._listePresentations, Me._listeAteliers)
                export.ExporterFormules()
            End If
        End Sub

        ''' <summary>
        ''' When the import reader succeeds, its rows replace ListeLignesFichier. The modified flag
        ''' is raised only if at least one row became a line.
        ''' </summary>
        Friend Sub ImporterFichier()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            Dim import As New EvremexImport(Me._listeNutrimentsComplet, Me._listeAteliers, Me._listeBases,
                                               Me._ListeMixes, Me._listePresentations)
            If import.ImporterFormules() Then
                If ChargerLignesFromImport(import.listeProduits) Then
                    Me._ModificationApportee = True
                End If
                RaiseEvent DataGridLoadedFromFile()
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the caller may go on. With no pending changes it returns True without
        ''' asking. Yes saves and returns the save result; Cancel returns False. Any other answer
        ''' reloads everything from the repository, rebuilds the grid, clears the flag and returns
        ''' True. An exception returns False.
        ''' </summary>
        Friend Function ValiderModifications() As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            Try
                If _ModificationApportee Then
                    ' The MessageBoxResult is stored as an Integer and compared with the enum
                    ' values below.
                    Dim res As Integer = System.Windows.MessageBox.Show(GestionTraduction.Traduire("Voulez-vous enregistrer les modifications apportées  ?"),
                        NOM_APPLI_AFFICHAGE, System.Windows.MessageBoxButton.YesNoCancel)

                    If res = System.Windows.MessageBoxResult.Yes Then
                        If Not EnregistrerModifications() Then Return False

                        Return True
                    ElseIf res = System.Windows.MessageBoxResult.Cancel Then
                        Return False
                    Else
                        ChargerListes()
                        GenererTableauEvremex()
                        Me._ModificationApportee = False
                        RaiseEvent DataGridLoadedFromBase()
                        Return True
                    End If
                Else
                    Return True
                End If

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds four fixed columns, then one column per master nutrient and one per atelier, in
        ''' list order. DataTable rejects a duplicate column name, so the nutrient and atelier names
        ''' must differ from each other and from the fixed headers.
        ''' </summary>
        Friend Function ChargerData(ByVal fromFile As Boolean) As DataTable
            Dim data As New DataTable()
            data.Columns.Add("Nom produit")
            data.Columns.Add("Type de présentation")
            data.Columns.Add("Code gescom")
            data.Columns.Add("Obsolete")

            For i As Integer = 0 To ListeNutrimentsComplet.Count - 1
                data.Columns.Add(ListeNutrimentsComplet(i).Nom)
            Next
            For i As Integer = 0 To ListeAteliers.Count - 1
                data.Columns.Add(ListeAteliers(i).Nom)
            Next

            If fromFile Then
                data = GetDataFromBase(data, ListeLignesFichier)
            Else
                data = GetDataFromBase(data, ListeLignes)
            End If

            Return data
        End Function

        ''' <summary>
        ''' Each row is four fixed values followed by the line's nutrient values and mode values in
        ''' list order. If a line has more values than there are columns, Rows.Add throws, and the
        ''' catch returns Nothing for the whole table.
        ''' </summary>
        Private Function GetDataFromBase(ByVal data As DataTable, ByVal source As List(Of EvremexLigne)) As DataTable
            Try
                For Each ligne As EvremexLigne In source
                    'construction ligne data
                    Dim linedata As New List(Of Object)
                    Dim codeProduit As String = ""
                    Dim typePresentation As String = ""
                    ' A line linked to a national product shows that product's code. An imported
                    ' line with no product shows the code read from the file.
                    If Not IsNothing(ligne.Produit) Then
                        codeProduit = ligne.Produit.CodeGescom
                    Else
                        codeProduit = ligne.Code_gescom
                    End If
                    If Not IsNothing(ligne.Presentation) Then
                        typePresentation = ligne.Presentation.Nom
                    End If
                    linedata.Add(ligne.Nom)
                    linedata.Add(typePresentation)
                    linedata.Add(codeProduit)
                    linedata.Add(ligne.Formule.Obsolete)

                    For Each nut As Nutriment In ligne.ListeNutriments
                        linedata.Add(nut.Valeur)
                    Next
                    For Each mode As ModeEmploi In ligne.ListeModeEmploie
                        linedata.Add(mode.Valeur)
                    Next

                    data.Rows.Add(linedata.ToArray)
                Next

                Return data
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A Nothing source returns False and leaves the previous file lines in place. Otherwise
        ''' both the file lines and the new formulas are reset first. The result is True only when
        ''' at least one row is kept.
        ''' </summary>
        Private Function ChargerLignesFromImport(ByVal source As List(Of EvremexImportHelper)) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            If IsNothing(source) Then Return False

            ListeLignesFichier = New List(Of EvremexLigne)
            ListeFormulesAAjouter = New List(Of Formule)

            For Each ligne As EvremexImportHelper In source
                Dim evremexLigne As EvremexLigne = ChargerLigneFromImport(ligne)
                If Not IsNothing(evremexLigne) Then ListeLignesFichier.Add(evremexLigne)
            Next

            If ListeLignesFichier.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Turns one imported row into a line, or returns Nothing to skip it. The row is skipped
        ''' when it has no base, when it repeats an earlier row, or when any step throws (for
        ''' example too few values, no regional nutrient row, or no presentation). The duplicate
        ''' check reads ListeLignesFichier as it grows, so rows are kept first-come.
        ''' </summary>
        Private Function ChargerLigneFromImport(ByVal ligne As EvremexImportHelper) As EvremexLigne
            Try
                Dim evremexLigne As New EvremexLigne()
                evremexLigne.Base = ligne.Base

                If IsNothing(evremexLigne.Base) Then Return Nothing

                'Formule ?
                Dim codeFormule = EvremexFormulesModel.ListeMixesToCode(ligne.ListeMixes)
                For Each formule As Formule In Me._listeFormules
                    ' An existing formula is reused when it has the same base and its own mixes
                    ' produce the same code.
                    If formule.CodeBase = ligne.Base.Code AndAlso FunctionsApplication.IsEquals(EvremexFormulesModel.ListeMixesToCode(formule.ListeMixes), codeFormule) Then
                        evremexLigne.Formule = formule
                        Exit For
                    End If
                Next

                'On vérifie qu'il n'y a pas déjà le même produit dans la liste importée
                For Each ligneCM As EvremexLigne In ListeLignesFichier
                    If ligneCM.Base.Code = evremexLigne.Base.Code AndAlso ligneCM.Formule.CodeFormule = codeFormule Then
                        Return Nothing
                    End If
                Next

                'Pas de formule, il faut la créer
                Dim nouvelleFormule As Boolean = IsNothing(evremexLigne.Formule)
                If IsNothing(evremexLigne.Formule) Then
                    ' With no stored match, a new formula is created. Its code is the mix code and
                    ' its name is the product name in upper case.
                    evremexLigne.Formule = New Formule() With {
                        .CodeBase = ligne.Base.Code,
                        .CodeFormule = codeFormule,
                        .ListeMixes = ligne.ListeMixes,
                        .Nom = ligne.NomProduit.ToUpperInvariant,
                        .Obsolete = False
                    }
                    ' New formulas are collected, once the line is kept, so that
                    ' EnregistreListeProduits can insert them along with the lines.
                End If

                evremexLigne.Nom = ligne.NomProduit

                'obsolete
                If LCase(ligne.Obsolete) = "true" Or LCase(ligne.Obsolete) = "vrai" Or LCase(ligne.Obsolete) = "vraie" _
                    Or LCase(ligne.Obsolete) = "1" Then
                    evremexLigne.Formule.Obsolete = True
                Else
                    evremexLigne.Formule.Obsolete = False
                End If

                'Liste des nutriments
                evremexLigne.ListeNutriments = New List(Of Nutriment)

                Dim i As Integer = 0
                Dim j As Integer = 0

                ' Imported nutrient values are positional. Index i of the row's list is paired
                ' with the i-th master nutrient. A shorter list makes Item throw, and the whole
                ' row is dropped.
                For Each nutriment As LansaTro.Nutriment In Me._listeNutrimentsComplet

                    Dim nutrimentEvremex As NutrimentModuleRegional = Nothing
                    ' Here the first matching regional row is used, because of the Exit For.
                    For Each nut As NutrimentModuleRegional In Me._ListeNutrimentsEvremex
                        If nut.Code_nutriment = nutriment.Code_nutriment Then
                            nutrimentEvremex = nut
                            Exit For
                        End If
                    Next

                    Dim valeurNutriment As Nullable(Of Double) = ligne.ListeNutriments.Item(i)
                    Dim nutr As New Nutriment() With {.CodeBase = evremexLigne.Base.Code,
                                                  .CodeFormule = evremexLigne.Formule.CodeFormule,
                                                  .CodeNutriment = nutriment.Code_nutriment, .Valeur = If(valeurNutriment.HasValue, CType(valeurNutriment, Single), New Nullable(Of Single)),
                                                  .Nom = nutriment.NomTraduction,
                                                  .NomUnite = nutrimentEvremex.Unite_mesureX.NomTraduction, .OrdreAffichage = nutrimentEvremex.Ordre_affichage}
                    evremexLigne.ListeNutriments.Add(nutr)
                    i += 1
                Next

                'modes d'emploi
                evremexLigne.ListeModeEmploie = New List(Of ModeEmploi)
                For Each atelier As Atelier In Me._listeAteliers
                    ' Mode values are positional too, paired with ateliers by index j.
                    Dim valeur As Nullable(Of Double) = ligne.listeModesEmploie.Item(j)
                    Dim mode As New ModeEmploi() With {.CodeBase = evremexLigne.Base.Code,
                                                  .CodeFormule = evremexLigne.Formule.CodeFormule,
                                                  .CodeAtelier = atelier.Code_atelier, .Valeur = If(valeur.HasValue, CType(valeur, Single), New Nullable(Of Single))}
                    evremexLigne.ListeModeEmploie.Add(mode)
                    j += 1
                Next

                evremexLigne.Presentation = ligne.TypePresentation
                ' The formula takes the imported presentation code. A row without a presentation
                ' throws here and is dropped.
                evremexLigne.Formule.CodePresentation = ligne.TypePresentation.Code

                'Produit
                Dim existeProduit As Boolean = False
                ' If a national product exists for this base and formula, it is linked and given
                ' the imported code. Otherwise the code is kept on the line itself.
                For Each produit As ProduitSnapshot In ListeProduitsNationaux
                    If produit.CodeBase = evremexLigne.Base.Code And produit.CodeFormule = evremexLigne.Formule.CodeFormule Then
                        evremexLigne.Produit = produit
                        evremexLigne.Produit.CodeGescom = ligne.codeProduit
                        existeProduit = True
                        Exit For
                    End If
                Next

                If Not existeProduit Then
                    evremexLigne.Code_gescom = ligne.codeProduit
                End If

                If nouvelleFormule Then ListeFormulesAAjouter.Add(evremexLigne.Formule)

                Return evremexLigne
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Encodes a set of mixes as an Integer. It sorts the mix codes and appends their digits
        ''' slot by slot for MaxMixes slots, filling empty slots with 0. For example, with MaxMixes
        ''' 3, codes {12,3} give 3, then 312, then 3120. Nothing and an empty list both give 0.
        ''' Mixes beyond MaxMixes are ignored. A result too large for Integer makes CInt throw.
        ''' </summary>
        Public Shared Function ListeMixesToCode(ByVal listeMixesLigne As List(Of Mix)) As Integer
            If IsNothing(listeMixesLigne) Then Return 0

            Dim codeMix As Integer
            ' Sorting makes the code independent of the order in which the mixes are listed.
            Dim ListeMixesCode As List(Of Integer) = (From x As Mix In listeMixesLigne
                            Select x.Code).ToList

            ListeMixesCode.Sort()

            For i As Integer = 0 To ConfigMineral.MaxMixes - 1
                If listeMixesLigne.Count > i Then
                    codeMix = CInt(CStr(codeMix) & CStr(ListeMixesCode.Item(i)))
                Else
                    codeMix = CInt(CStr(codeMix) & CStr(0))
                End If
            Next

            Return codeMix
        End Function

        ''' <summary>
        ''' Splits the name on single spaces and requires exactly four parts. It then looks for a
        ''' base whose name equals the second part exactly. For example, "A B C D" looks up a base
        ''' named "B". Any other part count, no match or an exception returns Nothing.
        ''' </summary>
        Private Function GetBaseByNomEvremex(ByVal nomProduit As String) As Base
            Try
                Dim baseStr As String
                Dim temp() As String = Split(nomProduit, " ")
                If temp.Count = 4 Then
                    baseStr = temp(1)
                Else
                    Return Nothing
                End If

                For Each base As Base In Me.ListeBases
                    If base.Nom = baseStr Then Return base
                Next

                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs only when an import has produced file lines. With no imported lines, nothing is
        ''' written and True is returned.
        ''' </summary>
        Friend Function EnregistrerModifications() As Boolean
            Try
                If Not IsNothing(Me.ListeLignesFichier) Then

                    ' Each step runs only if the previous one succeeded. Formulas and products are
                    ' written first, then nutrient values, then usage modes.
                    Dim res As Boolean = EnregistreListeProduits()

                    If res Then res = EnregistreListeNutriments()

                    If res Then res = EnregistrerModesEmploie()

                    If res Then
                        ' After the three writes succeed, the file lines are passed to the
                        ' national-product transfer, and the formulas are reloaded so later
                        ' imports match against the stored ones.
                        TransfererFormulesVersProduitsNationaux()
                        ChargerListeFormules()
                        Me._ModificationApportee = False
                    End If

                    If Not res Then Return False
                End If

                ' False is returned when a save step returned False or on an exception, and then
                ' the modification flag stays set.
                Return True
            Catch ex As Exception
                EcritLog(ex.Message)
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The repository receives both the file lines and the new formulas collected during the
        ''' import. On failure it logs and returns False, which stops the chain in
        ''' EnregistrerModifications.
        ''' </summary>
        Friend Function EnregistreListeProduits() As Boolean
            Try
                Return _repository.FormuleRepository.EnregistreListeProduits(Me.ListeLignesFichier, Me.ListeFormulesAAjouter)
            Catch ex As Exception
                EcritLog(ex.Message)
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the nutrient values of the imported lines. On failure it logs and returns False.
        ''' </summary>
        Friend Function EnregistreListeNutriments() As Boolean
            Try
                Return _repository.NutrimentsRepository.EnregistreListeNutriments(Me.ListeLignesFichier)
            Catch ex As Exception
                EcritLog(ex.Message)
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the usage-mode values of the imported lines. On failure it logs and returns
        ''' False.
        ''' </summary>
        Friend Function EnregistrerModesEmploie() As Boolean
            Try
                Return _repository.FormuleRepository.EnregistrerModesEmploie(Me.ListeLignesFichier)
            Catch ex As Exception
                EcritLog(ex.Message)
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Hands the imported lines to TransfertEvremexVersProduitsNationaux, which uses the same
        ''' repository.
        ''' </summary>
        Friend Function TransfererFormulesVersProduitsNationaux() As Boolean
            Try
                Dim transfert As New TransfertEvremexVersProduitsNationaux(Me._repository)
                Return transfert.LancerTransfer(Me.ListeLignesFichier)
            Catch ex As Exception
                EcritLog(ex.Message)
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Gives the close request the same answer as ValiderModifications: False on Cancel, on a
        ''' failed save or on an error. An exception is logged here as well.
        ''' </summary>
        Friend Function ValiderFermeture() As Boolean
            Try
                Return ValiderModifications()
            Catch ex As Exception
                GestionApplication.EcritLog(ex.Message)
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return False
            End Try
        End Function

    End Class
End Namespace
