' Imports a tab-separated formula file, DOSPF_LIBRA.TXT in REPERTOIRE_BASE, and loads its nutrient
' values into the national or regional product tables through the data context db. Initialisation
' groups the file's lines by formulation code into TableauLibra rows, each holding Nutriment
' objects, and binds them to dgFormules. The user links a row to a product by dragging it onto
' dgProduits or by selecting both and transferring, ticks rows, then BtnTransfertClick inserts,
' updates or deletes product nutrient rows and rewrites the file with only the rows that were not
' transferred. chkProduitsNationaux decides in every handler whether national (CODE_PAYS_BASE) or
' regional (CODE_REGION_BASE) tables are used. _selectedItem and _targetItem carry state across
' one drag, and _nutrimentsMS records which nutrients dgDetails currently shows on a dry-matter
' basis.
Imports System.Data.Linq.SqlClient
Imports System.Reflection
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Text

''' <summary>
''' Iteraction logic for FormulesLIBRA.xaml
''' </summary>
Partial Public Class FormulesLIBRA

    ''' <summary>
    ''' Data context of the product row that received the last drop, set in DgProduitsDrop and
    ''' checked in DgFormulesMouseMove once DoDragDrop returns; typed Object because it may be a
    ''' national or a regional product.
    ''' </summary>
    Private _targetItem As Object

    ''' <summary>
    ''' Formula row being dragged, set before DoDragDrop so that DgProduitsDrop, which runs while
    ''' the drag is in progress, can read its Code_formulation and ListeNutriments.
    ''' </summary>
    Private _selectedItem As TableauLibra

    ' Nutrients whose values are currently on a dry-matter basis.
    Private _nutrimentsMS As New HashSet(Of Nutriment)

    ''' <summary>
    ''' Builds the window, titles it from the base globals, loads the file through Initialisation
    ''' and then picks how the nutrient list is offered.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ucBandeauButtons.InitFermer()
        ' Makes the Delete button visible; BtnSupprimerClick handles it by deleting the import
        ' file and closing the window.
        ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible

        TraduireForm(Me)
        ChangerIconeApplication(Me)
        Title = NOM_APPLI & "    (" & REPERTOIRE_BASE & "\" & NOM_BASE & " - " & NOM_TECHNICIEN_BASE & ")"
        Title = Title & " - " & RenvoieNom(CODE_REGION_BASE, "REGION", "", "", "", False, True, False, "")
        If VERSION_TEST = True Then Title = Title & " - VERSION DE TEST "

        ' Must come after InitializeComponent because it reads chkProduitsNationaux and fills
        ' dgFormules, dgProduits and dgNutriments.
        Initialisation()

        'Mise à jour du 30/06/2014
        '****************************************
        If VERSION_TEST = False And Date.Now < New Date(2015, 7, 1) Then
            ' Outside test mode and before a fixed cutoff date, the nutrient list shows inline and
            ' the button is hidden. In test mode or after that date, the grid is hidden and the
            ' button opens Param_Nutriment in a dialog through BtnNutrimentsClick.
            ucBandeauButtons.btnNutriments.Visibility = Windows.Visibility.Collapsed
            dgNutriments.Visibility = Windows.Visibility.Visible
        Else
            ucBandeauButtons.btnNutriments.Visibility = Windows.Visibility.Visible
            dgNutriments.Visibility = Windows.Visibility.Collapsed
        End If


        '****************************************
    End Sub


    '*****Initialisation de l'écran avec le tableau des formules récupérées à partir de formulib (D + PF) *******
    Public Sub Initialisation()

        ' Reads the file line by line into the Formule list, fills each nutrient's source and
        ' destination values from the first matching product, loads the product and nutrient grids
        ' and colours the formulas. The wait cursor set below is put back at the end.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim Formule As New List(Of TableauLibra)     'Tableau final
        Dim ListeCodeNutriment As New List(Of Integer)
        Dim Rep, Ln As String
        Dim i, Num As Integer
        Dim Ret2 As Boolean
        ' Statut becomes each formula's Couleur: 1 when a regional product already carries the
        ' formulation code, 2 otherwise. MetAJourCouleursProd recomputes Couleur at the end of
        ' this method.
        Dim Statut As Integer = 2
        Dim Txt2 As String


        Mouse.OverrideCursor = Cursors.Wait
        ' Only nation-level managers and developers can switch the window to national products;
        ' for anyone else the checkbox stays hidden.
        If EST_RESPONSABLE_NATION Or DEVELOPPEUR Then
            chkProduitsNationaux.Visibility = Windows.Visibility.Visible
        Else
            chkProduitsNationaux.Visibility = Windows.Visibility.Collapsed
        End If
        ' Loaded once so the Statut test for each new formulation code runs in memory.
        Dim ListeProduitsRegionaux = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        ' Formulation parameters, matched by their Code_formulation against the fourth field of
        ' each line to find which nutrient that line feeds.
        Dim listeElementsFormulation = NutrimentRepository.GetElementsFormulation

        ' Formulation codes already seen. The first line for a code creates a TableauLibra row,
        ' and later lines with the same code add nutrients to that row.
        Dim listeCodeFormulation As New List(Of String)

        '********Parcours du fichier DOSPF_LIBRA.TXT **************
        If Dir(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT") <> "" Then
            ' Dir returns an empty string when the file is missing, in which case no formulas are
            ' read and dgFormules is left unbound.
            Try
                Rep = ""
                ' Encoding.Default reads the file with the system ANSI code page.
                Using sr As StreamReader = New StreamReader(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT", System.Text.Encoding.Default)
                    While sr.EndOfStream = False
                        ' Each non-empty line holds, separated by tabs: formulation code, formula
                        ' name, nutrient name, nutrient formulation code and value.
                        Txt2 = sr.ReadLine

                        Dim List3 As List(Of String) = New List(Of String)
                        If Txt2 <> "" Then
                            ' Splits on tabs by hand. For example "A\t\tB" gives "A", "" and "B",
                            ' so empty middle fields are kept, but a trailing tab adds no empty
                            ' last field. Mid returns "" past the end, and the i <= Len test ends
                            ' the inner loop there.
                            i = 1
                            Do Until i > Len(Txt2)
                                Ln = ""
                                Do While (Mid(Txt2, i, 1)) <> vbTab And i <= Len(Txt2)              ' caractère tabulation 
                                    Ln = Ln & Mid(Txt2, i, 1)
                                    i = i + 1
                                Loop
                                List3.Add(Ln)
                                i = i + 1
                            Loop
                            Try

                                ' Lines that do not split into exactly five fields are ignored
                                ' without any message.
                                If List3.Count = 5 Then
                                    Dim Fin As New TableauLibra 'Ligne du tableau final

                                    ' A new code starts a fresh row with Ret2 = True so it is
                                    ' appended below. A known code reuses the row already in
                                    ' Formule with Ret2 = False, so the row is not added twice.
                                    If listeCodeFormulation.Contains(List3(0)) = False Then
                                        listeCodeFormulation.Add(List3(0))

                                        Rep = List3(0)
                                        Ret2 = True

                                        Fin.ListeNutriments = New List(Of Nutriment)

                                        Dim requeteProduits = From prod In ListeProduitsRegionaux _
                                                    Where prod.Code_formulation = List3(0) _
                                                    Select prod

                                        Dim produitsAvecCode = requeteProduits.ToList

                                        Statut = 1
                                        If produitsAvecCode.Count = 0 Then Statut = 2


                                        ' Rows are numbered 1, 2, 3… in the order their code first
                                        ' appears in the file.
                                        Num += 1
                                        Fin.Numero = Num
                                        Fin.Code_formulation = List3(0)
                                        Fin.Formule = List3(1)

                                    Else

                                        Dim result1 = From source In Formule _
                                                     Where source.Code_formulation = List3(0) _
                                                     Select source

                                        ' Codes are unique in Formule because of
                                        ' listeCodeFormulation, so SingleOrDefault finds exactly
                                        ' the row created earlier.
                                        Fin = result1.SingleOrDefault


                                        Ret2 = False
                                    End If


                                    'Paramètres nutriments
                                    Dim parametreNutriment As ParametresNutriment = (From nut In listeElementsFormulation _
                                                                             Where nut.Code_formulation = List3(3)
                                                                             Select nut).OrderBy(Function(nut) nut.Ordre_affichage).FirstOrDefault()


                                    ' parametreNutriment is the formulation element whose
                                    ' Code_formulation equals the fourth field; if several match,
                                    ' the one with the lowest Ordre_affichage wins.
                                    Dim Nutr As New Nutriment

                                    ' Nutrient colour codes: 2 when no parameter or no linked
                                    ' NutrimentX exists (only the file's name is kept and Valeur
                                    ' is not set), 3 when a parameter exists without a
                                    ' coefficient, 1 when it has one. BtnTransfertClick warns when
                                    ' a displayed nutrient has colour 2.
                                    If IsNothing(parametreNutriment) OrElse IsNothing(parametreNutriment.NutrimentX) Then
                                        Nutr.Couleur = 2
                                        Nutr.Nom = List3(2)
                                        Fin.ListeNutriments.Add(Nutr)
                                    Else
                                        ' CopyFrom gives the nutrient its Code_nutriment and
                                        ' Ordre_affichage, which are later used to match product
                                        ' rows and to sort dgDetails.
                                        Nutr.CopyFrom(parametreNutriment.NutrimentX)
                                        If IsNothing(parametreNutriment.Code_formulation) Then
                                            Nutr.Nom = List3(2)
                                            Nutr.Couleur = 2
                                        Else
                                            If IsNothing(parametreNutriment.Coeff_formulation) Then
                                                Nutr.Couleur = 3
                                            Else
                                                Nutr.Couleur = 1
                                            End If
                                        End If
                                        If List3.Count > 4 Then
                                            ' Val returns 0 for an empty or non-numeric
                                            ' coefficient, so the value is kept as read. For
                                            ' example, value "12.5" with coefficient "10" gives
                                            ' 125, and with no coefficient gives 12.5. CType and
                                            ' CDbl parse the value with the current culture's
                                            ' decimal separator, while Val always expects a
                                            ' period.
                                            If Val(parametreNutriment.Coeff_formulation) = 0 Then 'si le coefficient n'est pas renseigné on ne multiplie pas par lui
                                                Nutr.Valeur = CType(List3(4), Single)
                                            Else
                                                Nutr.Valeur = CType((CDbl(List3(4)) * Val(parametreNutriment.Coeff_formulation)), Single)
                                            End If

                                        End If
                                        ' A line with an unknown code is added above with
                                        ' Couleur 2 and code 0, which the transfer skips.
                                        Fin.ListeNutriments.Add(Nutr)

                                        If Not ListeCodeNutriment.Contains(Nutr.Code_nutriment) Then
                                            ListeCodeNutriment.Add(Nutr.Code_nutriment)
                                        End If
                                    End If

                                    Fin.Couleur = Statut
                                    ' Only new rows are appended. Later lines for the same code
                                    ' change the row object already held in Formule.
                                    If Ret2 Then Formule.Add(Fin)

                                End If
                            Catch ex As Exception
                                ' A failing line, such as one whose value cannot be converted to a
                                ' number, is logged and skipped, and reading continues with the
                                ' next line.
                                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                            End Try

                        End If

                    End While
                    ' The grid is bound to this List(Of TableauLibra). ClickCheckedAll,
                    ' MetAJourCouleursProd and the transfer all read ItemsSource back as that
                    ' list.
                    dgFormules.ItemsSource = Formule
                End Using
            Catch ex As Exception
                ' Catches failures on the file as a whole, such as it being impossible to open.
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If


        'Maj des composants des produits
        Dim ListComposants As IList
        Dim NutComposants As IList
        ' Picks the national lists for CODE_PAYS_BASE or the regional lists for CODE_REGION_BASE.
        ' The same choice is made again inside the loop below.
        If chkProduitsNationaux.IsChecked Then
            ListComposants = db.ProduitNational.Where(Function(source) source.Code_pays = CODE_PAYS_BASE).Select(Function(source) source).ToList()

            NutComposants = db.NutrimentProduitNational.Where(Function(source) source.Code_pays = CODE_PAYS_BASE).Select(Function(source) source).ToList()
        Else
            ListComposants = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
            NutComposants = db.NutrimentProduitRegional.Where(Function(source) source.Code_region = CODE_REGION_BASE).Select(Function(source) source).ToList()

        End If

        ' For each formula, finds the first product carrying its code and fills every nutrient's
        ' ValeurSource (the file value) and ValeurDestination (the value stored for that product),
        ' so dgDetails can show them side by side. DgProduitsDrop, BtnTransfertClick and
        ' DgProduitsSelectionChanged repeat this pattern.
        For Each fml As TableauLibra In Formule
            Dim CodeFormulation As String = fml.Code_formulation
            Dim produit As Object
            Dim listeNutComposant As IList = Nothing
            If chkProduitsNationaux.IsChecked Then
                ' Items are handled as Object, so Code_formulation and the key properties are
                ' resolved by late binding at run time.
                produit = ListComposants.Cast(Of Object).Where(Function(source) source.Code_formulation = CodeFormulation And source.Code_pays = CODE_PAYS_BASE).Select(Function(source) source).FirstOrDefault
                If Not IsNothing(produit) Then listeNutComposant = NutComposants.Cast(Of Object).Where(Function(source) source.Code_produit_national = produit.Code_produit_national And source.Code_pays = produit.Code_pays).ToList()
            Else
                produit = ListComposants.Cast(Of Object).Where(Function(source) source.Code_formulation = CodeFormulation And source.Code_region = CODE_REGION_BASE).Select(Function(source) source).FirstOrDefault
                If Not IsNothing(produit) Then listeNutComposant = NutComposants.Cast(Of Object).Where(Function(source) source.Code_produit_regional = produit.Code_produit_regional And source.Code_region = produit.Code_region).ToList()
            End If
            If Not IsNothing(produit) Then
                'Nutriments du produit
                For Each nut As Nutriment In fml.ListeNutriments
                    Dim CodeNut As Integer = nut.Code_nutriment
                    nut.ValeurSource = nut.Valeur
                    If Not IsNothing(listeNutComposant) Then
                        ' Expects at most one stored row per nutrient for the product, because
                        ' SingleOrDefault throws when there are two.
                        Dim nutComposant = (From source In listeNutComposant
                                           Where source.Code_nutriment = CodeNut
                                           Select source).SingleOrDefault

                        ' A nutrient the product does not yet have keeps ValeurDestination
                        ' unchanged.
                        If Not IsNothing(nutComposant) Then
                            nut.ValeurDestination = nutComposant.Valeur
                        End If
                    End If
                Next
            End If
        Next


        ' Order matters: products are loaded before MetAJourCouleursProd colours each formula by
        ' whether a loaded product carries its code, and that method reads the
        ' dgFormules.ItemsSource bound above.
        ChargerListeProduits()
        ChargerListeNutriments()
        MetAJourCouleursProd()

        ' The details grid stays hidden, with the txtChoisir prompt shown, until a formula is
        ' selected. The transfer button appears only once a row is ticked.
        dgDetails.Visibility = Windows.Visibility.Collapsed
        txtChoisir.Visibility = Windows.Visibility.Visible
        btnTransfert.Visibility = Windows.Visibility.Collapsed

        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

#Region "Gestion de la grille de formulations"

    ''' <summary>
    ''' Copies a row checkbox's state onto the Ok flag of the row selected in dgFormules. It then
    ''' shows the transfer button only if at least one row is ticked.
    ''' </summary>
    Private Sub ClickChkProduit(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim chk As Boolean = sender.IsChecked
        ' On this single line the Else belongs to the inner If, so when a row is selected its Ok
        ' simply becomes chk.
        If IsNothing(dgFormules.SelectedItem) = False Then If chk = True Then dgFormules.SelectedItem.Ok = True Else dgFormules.SelectedItem.Ok = False
        btnTransfert.Visibility = Windows.Visibility.Collapsed
        For Each p In dgFormules.ItemsSource
            If p.Ok Then
                btnTransfert.Visibility = Windows.Visibility.Visible
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Header checkbox: ticks or unticks every row whose IsEnabled is set; disabled rows keep their
    ''' Ok. It then updates the transfer button the same way ClickChkProduit does.
    ''' </summary>
    Private Sub ClickCheckedAll(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim listeFormules = DirectCast(dgFormules.ItemsSource, List(Of TableauLibra))

        Dim chk As Boolean = sender.IsChecked

        ' When no file was loaded the grid is unbound and there is nothing to change.
        If IsNothing(listeFormules) Then Exit Sub

        For Each formule As TableauLibra In listeFormules
            If formule.IsEnabled Then formule.Ok = chk
        Next


        ' Rebinding makes the grid re-read every row so the new Ok values are displayed.
        dgFormules.ItemsSource = Nothing
        dgFormules.ItemsSource = listeFormules

        btnTransfert.Visibility = Windows.Visibility.Collapsed
        For Each p In dgFormules.ItemsSource
            If p.Ok Then
                btnTransfert.Visibility = Windows.Visibility.Visible
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts a copy drag of the selected formula row while the left button is held. DoDragDrop
    ''' blocks until the drop ends, and the drop itself is handled in DgProduitsDrop.
    ''' </summary>
    Private Sub DgFormulesMouseMove(sender As Object, e As MouseEventArgs) Handles dgFormules.MouseMove
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim position As Point = e.GetPosition(dgFormules)

            Dim item As Object = DirectCast(dgFormules.SelectedItem, Object)

            _selectedItem = CType(item, TableauLibra)

            If item IsNot Nothing Then
                Dim itemContainer As DataGridRow = CType(dgFormules.ItemContainerGenerator.ContainerFromItem(item), DataGridRow)
                If itemContainer IsNot Nothing Then
                    Dim dragResult As DragDropEffects = DragDrop.DoDragDrop(itemContainer, item, DragDropEffects.Copy)
                    ' Puts back the arrow cursor, because DragSourceGiveFeedback forces the hand
                    ' cursor for the whole drag.
                    Mouse.OverrideCursor = Cursors.Arrow
                    If dragResult = DragDropEffects.Copy AndAlso _targetItem IsNot Nothing Then
                        _selectedItem = CType(item, TableauLibra)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' While dragging over dgProduits, a drop is allowed only when the pointer is over a row.
    ''' Marking the event handled stops the grid's own drag handling.
    ''' </summary>
    Private Sub DgProduitsCaltalinCheckDropTarget(sender As Object, e As DragEventArgs) Handles dgProduits.DragEnter, dgProduits.DragLeave, dgProduits.DragOver
        If FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement)) Is Nothing Then
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The nutrient and details grids never accept the formula row.
    ''' </summary>
    Private Sub DgNonProduitsCaltalinCheckDropTarget(sender As Object, e As DragEventArgs) Handles dgNutriments.DragEnter, dgNutriments.DragLeave, dgNutriments.DragOver, dgDetails.DragEnter, dgDetails.DragLeave, dgDetails.DragOver
        e.Effects = DragDropEffects.None
        e.Handled = True
    End Sub

    ''' <summary>
    ''' During the drag the override cursor is the hand, and system cursors are used only when the
    ''' effect is not Copy.
    ''' </summary>
    Private Sub DragSourceGiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles dgFormules.GiveFeedback
        e.UseDefaultCursors = Not (e.Effects = DragDropEffects.Copy)
        Mouse.OverrideCursor = System.Windows.Input.Cursors.Hand
    End Sub

    ''' <summary>
    ''' Links the dragged formula to the product row it was dropped on. It asks for confirmation if
    ''' the product already has a code, moves the code from any other product to this one, saves,
    ''' then refreshes nutrient comparison values, the product grid and the colours.
    ''' </summary>
    Private Sub DgProduitsDrop(sender As Object, e As DragEventArgs) Handles dgProduits.Drop
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The effect stays None unless the drop landed on a row.
        e.Effects = DragDropEffects.None
        e.Handled = True

        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement))
        If row IsNot Nothing Then
            Mouse.OverrideCursor = Cursors.Arrow
            _targetItem = row.DataContext
            e.Effects = DragDropEffects.Copy
            If IsNothing(_selectedItem) = False AndAlso IsNothing(_targetItem) = False Then

                Dim chk As Boolean = False
                ' A product with no formulation code is relinked without asking; one that already
                ' has a code needs the user's confirmation.
                If IsNothing(_targetItem.Code_formulation) = False Then
                    If MsgBox(_targetItem.Nom & " : " & Traduire("Confirmez-vous le changement de code formulation de ce produit ?", False, False, ""), vbYesNo, Nothing) = MsgBoxResult.Yes Then
                        chk = True
                    End If
                Else
                    chk = True
                End If

                If chk Then

                    ' Keeps one product per code in the grid. For example, dropping formula F12 on
                    ' product B while product A holds F12 clears A's code and sets Statut 2 on
                    ' both, then gives B the code F12.
                    For Each produit In dgProduits.ItemsSource
                        If produit.Code_formulation = _selectedItem.Code_formulation Then
                            produit.Code_formulation = Nothing
                            produit.Statut = 2
                        End If
                    Next


                    _targetItem.Code_formulation = _selectedItem.Code_formulation
                    _targetItem.Statut = 2
                    ' Saves the code changes right away, before the nutrient tables are read again
                    ' below.
                    db.SubmitChanges()

                    'Maj des composants des produits
                    Dim NutComposants As IList
                    ' Read again after the save so the destination values reflect the database's
                    ' current state.
                    If chkProduitsNationaux.IsChecked Then
                        NutComposants = db.NutrimentProduitNational.Where(Function(source) source.Code_pays = CODE_PAYS_BASE).Select(Function(source) source).ToList()
                    Else
                        NutComposants = db.NutrimentProduitRegional.Where(Function(source) source.Code_region = CODE_REGION_BASE).Select(Function(source) source).ToList()

                    End If

                    Dim listeNutComposant As IList
                    If chkProduitsNationaux.IsChecked Then
                        If IsNothing(_targetItem) = False Then listeNutComposant = NutComposants.Cast(Of Object).Where(Function(source) source.Code_produit_national = DirectCast(_targetItem, ProduitNational).Code_produit_national And source.Code_pays = DirectCast(_targetItem, ProduitNational).Code_pays).ToList()
                    Else
                        If IsNothing(_targetItem) = False Then listeNutComposant = NutComposants.Cast(Of Object).Where(Function(source) source.Code_produit_regional = DirectCast(_targetItem, ProduitRegional).Code_produit_regional And source.Code_region = DirectCast(_targetItem, ProduitRegional).Code_region).ToList()
                    End If


                    If IsNothing(_targetItem) = False Then
                        'Nutriments du produit
                        For Each nut As Nutriment In _selectedItem.ListeNutriments
                            Dim CodeNut As Integer = nut.Code_nutriment
                            nut.ValeurSource = nut.Valeur
                            If IsNothing(listeNutComposant) = False Then
                                Dim nutComposant = (From source In listeNutComposant
                                                   Where source.Code_nutriment = CodeNut
                                                   Select source).SingleOrDefault

                                If IsNothing(nutComposant) = False Then
                                    nut.ValeurDestination = nutComposant.Valeur
                                End If
                            End If
                        Next
                    End If
                    ' Couleur 1 marks the dragged formula as linked; MetAJourCouleursProd below
                    ' recomputes the colours for all rows.
                    _selectedItem.Couleur = 1

                    ChargerListeProduits()
                    MetAJourCouleursProd()

                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from element and returns the first ancestor, or element itself, of
    ''' type T. For example, a drop on a TextBlock inside a cell returns its DataGridRow. It returns
    ''' Nothing when element is Nothing, is not a UIElement, or has no such ancestor.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As UIElement)(element As UIElement) As T
        Dim parent As UIElement = element
        While parent IsNot Nothing
            Dim correctlyTyped As T = TryCast(parent, T)
            If correctlyTyped IsNot Nothing Then
                Return correctlyTyped
            End If
            parent = TryCast(VisualTreeHelper.GetParent(parent), UIElement)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the selected formula's nutrients sorted by Ordre_affichage, converts them to a
    ''' dry-matter basis if chkMS is ticked, and selects the first product with the same formulation
    ''' code.
    ''' </summary>
    Private Sub DgFormulesSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgFormules.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Pending edits in the three grids are committed first, because WPF throws when a
            ' collection view is refreshed or replaced during an edit transaction. The catch below
            ' commits again and retries.
            RefreshingDataGrid()

            If IsNothing(dgFormules.SelectedItem) = False Then
                dgDetails.Visibility = Windows.Visibility.Visible
                Dim NumSelect As TableauLibra = dgFormules.SelectedItem

                Try
                    ' ToList copies only the references, so edits in dgDetails change the very
                    ' Nutriment objects held by the formula row and used by the transfer.
                    dgDetails.ItemsSource = (From x In NumSelect.ListeNutriments Order By x.Ordre_affichage).ToList
                Catch eReguled As Exception
                    RefreshingDataGrid()
                    dgDetails.ItemsSource = (From x In NumSelect.ListeNutriments Order By x.Ordre_affichage).ToList
                End Try

                txtChoisir.Visibility = Windows.Visibility.Collapsed
                If chkMS.IsChecked Then
                    Dim source = CType(dgDetails.ItemsSource, List(Of Nutriment))

                    If IsNothing(source) = False Then
                        ' Nutrient code 1 is the dry-matter row divided by below; at most one such
                        ' row is expected.
                        Dim obj As Object = (From ob In dgDetails.ItemsSource.Cast(Of Object) Where ob.Code_nutriment = 1).SingleOrDefault

                        If Not IsNothing(obj) Then
                            'On divise par la MS
                            For Each nut As Nutriment In source
                                ' _nutrimentsMS.Add returns False for a nutrient already
                                ' converted, so selecting the same formula again does not divide
                                ' twice. Example: dry matter 88 and protein 17.6 give 17.6 / 88 ×
                                ' 100 = 20.
                                If nut.Code_nutriment <> 1 AndAlso _nutrimentsMS.Add(nut) Then
                                    If IsNothing(nut.Valeur) = False Then nut.Valeur = nut.Valeur.Value / obj.Valeur * 100
                                    If IsNothing(nut.ValeurSource) = False Then nut.ValeurSource = nut.ValeurSource.Value / obj.ValeurSource * 100
                                    If IsNothing(nut.ValeurDestination) = False Then nut.ValeurDestination = nut.ValeurDestination.Value / obj.ValeurDestination * 100
                                End If
                            Next
                        Else
                            MsgBox(Traduire("Pas de MS !!!", False, False, ""), vbOKOnly, Nothing)
                        End If

                        ' Rebinding shows the converted values; the retry mirrors the one above.
                        Try
                            dgDetails.ItemsSource = Nothing
                            dgDetails.ItemsSource = (From x In source Order By x.Ordre_affichage).ToList
                        Catch eReguled As Exception
                            RefreshingDataGrid()
                            dgDetails.ItemsSource = Nothing
                            dgDetails.ItemsSource = (From x In source Order By x.Ordre_affichage).ToList
                        End Try

                    End If
                End If
                'SELECTION DU PRODUIT CORRESPONDANT A LA FORMULE DANS LE DATAGRID DES PRODUITS********************************************************************
                If IsNothing(dgProduits.ItemsSource) = False Then

                    ' Selects and scrolls to the first product whose code matches. Changing
                    ' dgProduits.SelectedItem raises DgProduitsSelectionChanged, which refills the
                    ' nutrients' source and destination values.
                    Dim resultItemSource = dgProduits.ItemsSource.Cast(Of Object)().Where(Function(sourceDestination) sourceDestination.Code_formulation = NumSelect.Code_formulation).Select(Function(sourceDestination) sourceDestination).FirstOrDefault

                    If Not IsNothing(resultItemSource) Then dgProduits.SelectedItem = resultItemSource : dgProduits.ScrollIntoView(dgProduits.SelectedItem)
                    ' The source and destination captions are shown only when a matching product
                    ' was found.
                    If IsNothing(resultItemSource) Then
                        txtValeurDestination.Visibility = Windows.Visibility.Collapsed
                        txtValeurSource.Visibility = Windows.Visibility.Collapsed
                    Else
                        txtValeurDestination.Visibility = Windows.Visibility.Visible
                        txtValeurSource.Visibility = Windows.Visibility.Visible
                    End If
                Else
                    txtValeurDestination.Visibility = Windows.Visibility.Collapsed
                    txtValeurSource.Visibility = Windows.Visibility.Collapsed

                End If

            Else
                dgDetails.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' For each of the three grids, commits any pending edit or new item in its default view. On
    ''' failure it logs the grid name and cancels instead, so an open transaction never blocks a
    ''' later ItemsSource change.
    ''' </summary>
    Private Sub RefreshingDataGrid()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        For Each dg In {dgFormules, dgDetails, dgProduits}
            Try
                ' GetDefaultView returns Nothing for an unbound grid, which the check below skips;
                ' for a List source the view is a ListCollectionView.
                Dim cv1 = DirectCast(CollectionViewSource.GetDefaultView(dg.ItemsSource), ListCollectionView)
                If IsNothing(cv1) = False Then

                    Try
                        If cv1.IsEditingItem Then cv1.CommitEdit()
                        If cv1.IsAddingNew Then cv1.CommitNew()

                    Catch ex As Exception
                        EcritLog(dg.Name)
                        ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                        Try
                            cv1.CancelEdit()
                            cv1.CancelNew()
                        Catch ex3 As Exception
                            ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                        End Try
                    End Try
                End If
            Catch ex As Exception
                ' Each grid has its own Try, so a failure on one grid does not stop the others.
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        Next

    End Sub

#End Region

#Region "Gestion de la grille des produits"



    ''' <summary>
    ''' National products, sorted by Nom, are used only when the checkbox is both visible and
    ''' ticked; otherwise the regional list comes from the repository.
    ''' </summary>
    Public Sub ChargerListeProduits()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim rep As Object
        If chkProduitsNationaux.IsChecked = True AndAlso chkProduitsNationaux.Visibility = Visibility.Visible Then
            rep = (From prod In db.ProduitNational
                   Where prod.Code_pays = CODE_PAYS_BASE
                   Select prod).OrderBy(Function(prod) prod.Nom).ToList()
        Else
            rep = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        End If

        dgProduits.ItemsSource = rep

    End Sub

    Private Sub ChargerListeNutriments()
        ' Fills the reference nutrient grid, which is also reloaded after the nutrient editor
        ' closes.
        dgNutriments.ItemsSource = NutrimentModel.GetListeElements(False)
    End Sub

#End Region

#Region "Gestion des Composants"

    ''' <summary>
    ''' Switching between national and regional reloads the product grid and recolours the formulas
    ''' against the new list.
    ''' </summary>
    Private Sub ChkProduitsNationauxClick(sender As Object, e As RoutedEventArgs) Handles chkProduitsNationaux.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerListeProduits()
        MetAJourCouleursProd()
    End Sub

    ''' <summary>
    ''' Opens the product editor for the double-clicked product in a modal WindowVide, using the
    ''' national or regional location to match the checkbox.
    ''' </summary>
    Private Sub DgProduitsMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgProduits.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(dgProduits.SelectedItem) Then
            Dim p As New Param_Produit
            If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked Then
                p.SetProduit(Location.NATIONAL, 0, False)
            Else
                p.SetProduit(Location.REGIONAL, 0, False)
            End If
            p.Init(Me, dgProduits.SelectedItem)
            Dim w As New WindowVide
            w.Owner = Me
            w.Content = p
            w.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Opens the nutrient editor, at the worldwide location, for the double-clicked reference
    ''' nutrient.
    ''' </summary>
    Private Sub DgNutrimentsMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgNutriments.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(dgNutriments.SelectedItem) Then
            Dim p As New Param_Nutriment(Location.MONDIAL)
            p.Init(Me, dgNutriments.SelectedItem)
            Dim w As New WindowVide
            w.Owner = Me
            w.Content = p
            w.ShowDialog()
        End If
    End Sub

#End Region

#Region "Gestion de la mise à jour"

    ''' <summary>
    ''' Transfers the ticked formulas into the product nutrient tables. It confirms with the user,
    ''' warns about unknown nutrients, optionally relinks the selected product, then writes values
    ''' for every product carrying each ticked code and saves once. The formulas left in the grid,
    ''' and the lines kept in the file, are those not transferred.
    ''' </summary>
    Private Sub BtnTransfertClick(sender As Object, e As RoutedEventArgs) Handles btnTransfert.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If MsgBox(Traduire("Voulez-vous exécuter la mise à jour depuis LIBRA ?", False, False, ""), vbYesNo, Nothing) = MsgBoxResult.No Then Exit Sub

        Dim EstMS, Tout_transfert As Boolean

        ' Only the nutrients currently shown in dgDetails, meaning the selected formula's, are
        ' checked for colour 2 (unknown).
        If Not IsNothing(dgDetails.ItemsSource) Then
            For Each nut As Nutriment In dgDetails.ItemsSource
                If nut.Couleur.Equals(2) Then
                    If MsgBox(Traduire("Tous les nutriments ne sont pas renseignés dans CALTALIN, voulez-vous procéder quand même ?", False, False, ""), vbYesNo, Nothing) = MsgBoxResult.No Then Exit Sub
                    Exit For
                End If
            Next
        End If

        Mouse.OverrideCursor = Cursors.Wait


        ' Product and nutrient tables are loaded once so the lookups in the loops below run in
        ' memory.
        Dim listeNutrimentProduitNational = db.NutrimentProduitNational.Where(Function(nut) nut.Code_pays = CODE_PAYS_BASE).Select(Function(nut) nut).ToList()
        Dim listeNutrimentProduitRegional = db.NutrimentProduitRegional.Where(Function(nut) nut.Code_region = CODE_REGION_BASE).Select(Function(nut) nut).ToList()
        Dim listeProduitRegional = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        Dim listeProduitNational = (From prod In db.ProduitNational
                                           Where prod.Code_pays = CODE_PAYS_BASE
                                           Select prod).ToList()

        If Not IsNothing(dgProduits.SelectedItem) AndAlso Not IsNothing(dgFormules.SelectedItem) Then
            ' With a product and a formula both selected and different codes, the product is
            ' relinked as in DgProduitsDrop. With the same code, the formula is simply ticked.
            If dgProduits.SelectedItem.Code_formulation <> dgFormules.SelectedItem.Code_formulation Then
                If MsgBox(Traduire("Confirmez-vous le changement de code formulation de ce produit ?", False, False, ""), vbYesNo, Nothing) = MsgBoxResult.Yes Then


                    'Suppression du code formulation pour les produits qui l'ont
                    Dim CodeForm As String = dgProduits.SelectedItem.Code_formulation
                    ' Other products carrying the formula's code lose it, so the code ends up on
                    ' the selected product only.
                    For Each produit In dgProduits.ItemsSource
                        If produit.Code_formulation = dgFormules.SelectedItem.Code_formulation Then
                            produit.Code_formulation = Nothing
                            produit.Statut = 2
                        End If
                    Next

                    'Affectation du code formulation au produit sélectionné
                    dgProduits.SelectedItem.Code_formulation = dgFormules.SelectedItem.Code_formulation
                    dgProduits.SelectedItem.Statut = 2

                    ' The relink is saved before the nutrient values are read again for the
                    ' comparison columns.
                    db.SubmitChanges()

                    Dim NutComposants As IList
                    If chkProduitsNationaux.IsChecked Then
                        NutComposants = db.NutrimentProduitNational.Where(Function(source) source.Code_pays = CODE_PAYS_BASE).Select(Function(source) source).ToList()
                    Else
                        NutComposants = db.NutrimentProduitRegional.Where(Function(source) source.Code_region = CODE_REGION_BASE).Select(Function(source) source).ToList()

                    End If

                    Dim listeNutComposant As IList
                    If chkProduitsNationaux.IsChecked Then
                        If IsNothing(dgProduits.SelectedItem) = False Then listeNutComposant = NutComposants.Cast(Of Object).Where(Function(source) source.Code_produit_national = dgProduits.SelectedItem.Code_produit_national And source.Code_pays = dgProduits.SelectedItem.Code_pays).ToList()
                    Else
                        If IsNothing(dgProduits.SelectedItem) = False Then listeNutComposant = NutComposants.Cast(Of Object).Where(Function(source) source.Code_produit_regional = dgProduits.SelectedItem.Code_produit_regional And source.Code_region = dgProduits.SelectedItem.Code_region).ToList()
                    End If


                    If IsNothing(dgProduits.SelectedItem) = False Then
                        'Nutriments du produit
                        For Each nut As Nutriment In dgFormules.SelectedItem.ListeNutriments
                            Dim CodeNut As Integer = nut.Code_nutriment
                            nut.ValeurSource = nut.Valeur
                            If IsNothing(listeNutComposant) = False Then
                                Dim nutComposant = (From source In listeNutComposant
                                                   Where source.Code_nutriment = CodeNut
                                                   Select source).SingleOrDefault

                                If IsNothing(nutComposant) = False Then
                                    nut.ValeurDestination = nutComposant.Valeur
                                End If
                            End If
                        Next
                    End If

                    ' The relinked formula is ticked so the loop below transfers it.
                    dgFormules.SelectedItem.Ok = True

                    ' CodeForm holds the product's previous code. Rows with that old code are
                    ' unticked because the product no longer carries it. For example, relinking a
                    ' product from F7 to F12 ticks F12 and unticks F7. Nothing compares equal to
                    ' "", so a product without a previous code skips this.
                    If CodeForm <> "" Then
                        'Et on les passe à False dans le tableau de gauche pour les produits qui ont cette formule
                        For Each dr In dgFormules.ItemsSource
                            If dr.Code_formulation = CodeForm AndAlso dr.Ok = True Then dr.Ok = False
                        Next
                    End If

                End If
            Else
                dgFormules.SelectedItem.Ok = True
            End If
        End If

        '***********************************************************

        'Liste des codes catégorie des produits servant au MTC (tableau de conversion)
        Dim ListeCatMS = (From source In db.Categorie Where source.MS = True Select source.Code_categorie).ToList

        'Cette procédure transfert les composants dans la base SQL Server
        For Each tabLibra As TableauLibra In dgFormules.ItemsSource
            ' Only ticked rows are written. The national tables are used only when the checkbox is
            ' both visible and ticked.
            If tabLibra.Ok Then

                Dim CodeFormulation As String = tabLibra.Code_formulation
                Dim produit As Object

                If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked = True Then
                    produit = listeProduitNational.Where(Function(source) source.Code_formulation = CodeFormulation).Select(Function(source) source).ToList()
                Else
                    produit = listeProduitRegional.Where(Function(source) source.Code_formulation = CodeFormulation).Select(Function(source) source).ToList()
                End If

                ' A ticked formula that no product carries is unticked, so it stays in the grid
                ' and in the file.
                If Not IsNothing(produit) AndAlso produit.Count > 0 Then
                    Dim CategorieProd As Integer
                    ' Every product carrying the code receives the values, not only the first one
                    ' found.
                    For Each prod In produit
                        Dim Code_prod As Integer
                        If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked = True Then
                            Code_prod = prod.Code_produit_national
                            CategorieProd = DirectCast(prod, ProduitNational).Code_categorie
                        Else
                            Code_prod = prod.Code_produit_regional
                            CategorieProd = DirectCast(prod, ProduitRegional).Code_categorie
                        End If

                        For Each nut As Nutriment In tabLibra.ListeNutriments
                            If nut.Code_nutriment <> 0 Then    ' Nutriment non affecté
                                Dim CodeNut As Integer = nut.Code_nutriment
                                Dim resultOld As Object
                                If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked = True Then
                                    ' The preloaded lists are already filtered by country or
                                    ' region, so product code and nutrient code identify the row;
                                    ' at most one is expected.
                                    resultOld = listeNutrimentProduitNational.Where(Function(nutOld) nutOld.Code_produit_national = Code_prod And nutOld.Code_nutriment = CodeNut).Select(Function(nutOld) nutOld).SingleOrDefault
                                Else
                                    resultOld = listeNutrimentProduitRegional.Where(Function(nutOld) nutOld.Code_produit_regional = Code_prod And nutOld.Code_nutriment = CodeNut).Select(Function(nutOld) nutOld).SingleOrDefault
                                End If

                                Dim nouveauEnreg As Boolean
                                ' On this single line both statements after Else run only for an
                                ' existing row, so EstMS takes that row's Ms flag.
                                If IsNothing(resultOld) Then nouveauEnreg = True Else nouveauEnreg = False : EstMS = resultOld.Ms

                                'Tests 
                                If nouveauEnreg Then
                                    'Insertion de toutes nouvelles valeurs
                                    Dim newNutPro As Object
                                    If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked = True Then
                                        newNutPro = New NutrimentProduitNational
                                        newNutPro.Code_produit_national = Code_prod
                                        newNutPro.Code_pays = CODE_PAYS_BASE
                                    Else
                                        newNutPro = New NutrimentProduitRegional
                                        newNutPro.Code_produit_regional = Code_prod
                                        newNutPro.Code_region = CODE_REGION_BASE
                                    End If
                                    newNutPro.Code_nutriment = CodeNut
                                    ' ListeCatMS holds the codes of categories flagged MS in
                                    ' Categorie. A new row is marked Ms when its product's
                                    ' category is in that list, except for nutrient codes 1 and
                                    ' 37.
                                    If ListeCatMS.Contains(CategorieProd) And newNutPro.Code_nutriment <> 1 And newNutPro.Code_nutriment <> 37 Then
                                        newNutPro.Ms = True
                                    Else
                                        newNutPro.Ms = False
                                    End If

                                    newNutPro.Valeur = nut.Valeur
                                    ' Statut 1 marks an inserted row; Statut 2 marks an updated
                                    ' row below.
                                    newNutPro.Statut = 1

                                    If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked = True Then
                                        db.NutrimentProduitNational.InsertOnSubmit(newNutPro)
                                    Else
                                        db.NutrimentProduitRegional.InsertOnSubmit(newNutPro)
                                    End If

                                Else
                                    'Sauvegarde de la valeur précédente et mise à jour de la nouvelle
                                    If Not IsNothing(nut.Valeur) Then
                                        ' The old value is kept in Valeur_precedente. For example,
                                        ' a stored 12 replaced by 14 leaves Valeur_precedente 12,
                                        ' Valeur 14 and Statut 2.
                                        resultOld.Valeur_precedente = resultOld.Valeur
                                        resultOld.Valeur = nut.Valeur
                                        resultOld.Ms = EstMS
                                        resultOld.Statut = 2
                                    Else    'Suppression du nutriment concerné pour ce produit
                                        ' The delete is only queued; like the inserts and updates,
                                        ' it reaches the database at the single SubmitChanges
                                        ' below.
                                        If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked = True Then
                                            db.NutrimentProduitNational.DeleteOnSubmit(resultOld)
                                        Else
                                            db.NutrimentProduitRegional.DeleteOnSubmit(resultOld)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next

                Else
                    tabLibra.Ok = False
                End If
            End If
        Next
        ' One save for every queued insert, update and delete of the transfer.
        db.SubmitChanges()

        'Recréation du DOSPF_LIBRA à partir des valeurs qui n'ont pas été mis à jour
        Dim DOSPFLIBRA As New List(Of TableauLibra)
        ' Rows still unticked are cloned into a new list. Tout_transfert stays True only if every
        ' row was ticked and transferred.
        Tout_transfert = True
        For Each tab As TableauLibra In dgFormules.ItemsSource
            If tab.Ok = False Then
                Tout_transfert = False
                Dim fin As New TableauLibra
                fin.CopyFrom(tab)       'Clonage de l'objet pour le réintroduire à la grille
                DOSPFLIBRA.Add(fin)
            End If
        Next

        ' The grid now lists only the formulas that were not transferred.
        dgFormules.ItemsSource = DOSPFLIBRA

        Mouse.OverrideCursor = Cursors.Arrow

        MsgBox(Traduire("Récupération terminée", False, False, ""), vbOKOnly, Nothing)

        '*************** Suppression des formules récupérées du fichier DOSPF_LIBRA.TXT**************
        If Tout_transfert Then  'Tout le tableau a été transféré dans Caltalin
            ' When everything was transferred the file is deleted, and any error while deleting is
            ' ignored.
            Try
                File.Delete(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT")
            Catch eFile As Exception
            End Try

        Else
            ' Otherwise a line is kept only if its first field, the text before the first tab, is
            ' the code of a remaining formula. For example, with F7 remaining, "F7\t…" lines are
            ' written and "F12\t…" lines are dropped. Empty lines are dropped too.
            Dim Fichier1 As String = REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT"
            Dim Fichier2 As String = REPERTOIRE_BASE & "\DOSPF_LIBRA2.TXT"
            Using reader As StreamReader = New StreamReader(Fichier1, System.Text.Encoding.Default)
                Using writer As StreamWriter = New StreamWriter(Fichier2, False, Encoding.Default)
                    Dim ligne, rep As String
                    Dim i As Integer
                    While reader.EndOfStream = False
                        ligne = reader.ReadLine
                        If ligne <> "" Then
                            i = 1
                            rep = ""

                            Do While (Mid(ligne, i, 1)) <> vbTab And i <= Len(ligne)
                                rep = rep & Mid(ligne, i, 1)
                                i = i + 1
                            Loop

                            For Each formuleTrans In DOSPFLIBRA
                                If formuleTrans.Code_formulation = rep Then
                                    writer.WriteLine(ligne)
                                    Exit For
                                End If
                            Next
                        End If
                    End While
                End Using
            End Using
            'Suppression du fichier original
            Try
                ' The filtered copy replaces the original and the temporary file is then removed.
                ' Errors during this swap are ignored.
                File.Copy(Fichier2, Fichier1, True)
                File.Delete(Fichier2)
            Catch ex As Exception
            End Try
        End If
        ' None of the remaining rows is ticked, so the button is hidden until one is.
        btnTransfert.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Converts the displayed nutrients to or from a dry-matter basis using the code-1 row.
    ''' _nutrimentsMS ensures each nutrient is divided only once and multiplied back only if it was
    ''' divided. Example: dry matter 88 turns protein 17.6 into 20 when ticked and back into 17.6
    ''' when unticked.
    ''' </summary>
    Private Sub ChkMSClick(sender As Object, e As RoutedEventArgs) Handles chkMS.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim listeFormules = dgDetails.ItemsSource
        If Not IsNothing(listeFormules) Then
            Dim obj As Object = (From ob In dgDetails.ItemsSource.Cast(Of Object) Where ob.Code_nutriment = 1).SingleOrDefault

            ' Without a dry-matter row, or with an empty dry-matter value, nothing is converted
            ' and the user is told.
            If Not IsNothing(obj) AndAlso Not IsNothing(obj.Valeur) Then
                'On divise par la MS
                For Each nut As Nutriment In listeFormules
                    If nut.Code_nutriment <> 1 Then
                        If chkMS.IsChecked = True AndAlso _nutrimentsMS.Add(nut) Then
                            ' Each of the three values is converted with its own dry-matter value,
                            ' and a dry-matter value of 0 leaves that column unchanged.
                            If IsNothing(nut.Valeur) = False AndAlso Val(obj.Valeur) <> 0 Then nut.Valeur = nut.Valeur.Value / obj.Valeur * 100
                            If IsNothing(nut.ValeurSource) = False AndAlso Val(obj.ValeurSource) <> 0 Then nut.ValeurSource = nut.ValeurSource.Value / obj.ValeurSource * 100
                            If IsNothing(nut.ValeurDestination) = False AndAlso Val(obj.ValeurDestination) <> 0 Then nut.ValeurDestination = nut.ValeurDestination.Value / obj.ValeurDestination * 100
                        ElseIf chkMS.IsChecked = False AndAlso _nutrimentsMS.Remove(nut) Then
                            If IsNothing(nut.Valeur) = False AndAlso Val(obj.Valeur) <> 0 Then nut.Valeur = nut.Valeur.Value * obj.Valeur / 100
                            If IsNothing(nut.ValeurSource) = False AndAlso Val(obj.ValeurSource) <> 0 Then nut.ValeurSource = nut.ValeurSource.Value * obj.ValeurSource / 100
                            If IsNothing(nut.ValeurDestination) = False AndAlso Val(obj.ValeurDestination) <> 0 Then nut.ValeurDestination = nut.ValeurDestination.Value * obj.ValeurDestination / 100
                        End If
                    End If
                Next
            Else
                MsgBox(Traduire("Pas de MS !!!", False, False, ""), vbOKOnly, Nothing)
            End If

            ' Rebinding makes the grid show the converted values.
            dgDetails.ItemsSource = Nothing
            dgDetails.ItemsSource = listeFormules
        End If

    End Sub

    ''' <summary>
    ''' After two confirmations, deletes the import file for good and closes the window.
    ''' </summary>
    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If MsgBox(Traduire("Etes-vous sûr de vouloir supprimer ce fichier provenant de LIBRA ?", False, False, ""), vbYesNo, Nothing) = MsgBoxResult.No Then Exit Sub
        If MsgBox(Traduire("Vous ne pourrez plus récupérer ces produits (sauf en les redemandant à la formulation).", False, False, "") _
                  & vbNewLine & Traduire("Voulez-vous continuer ?", False, False, ""), vbYesNo, Nothing) = MsgBoxResult.No Then
            Exit Sub
        Else
            File.Delete(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT")
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Colours each formula 1 when at least one loaded product (national or regional, as chosen by
    ''' the checkbox) carries its formulation code, and 2 otherwise. It then rebinds dgFormules so
    ''' the colours show.
    ''' </summary>
    Public Sub MetAJourCouleursProd()
        Dim Couleur As Integer
        Dim x As List(Of Integer)
        Dim ListeFormules As List(Of TableauLibra) = dgFormules.ItemsSource
        Dim ListProdN As New List(Of ProduitNational)
        Dim ListProdR As New List(Of ProduitRegional)

        If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked Then
            ListProdN = (From prod In db.ProduitNational
                     Where prod.Code_pays = CODE_PAYS_BASE
                     Select prod).ToList()
        Else
            ListProdR = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        End If

        ' Nothing to colour when no file was loaded.
        If IsNothing(ListeFormules) = False Then
            For Each formule As TableauLibra In ListeFormules
                Couleur = 1
                If chkProduitsNationaux.Visibility = Visibility.Visible AndAlso chkProduitsNationaux.IsChecked Then
                    x = (From prod In ListProdN
                         Where prod.Code_formulation = formule.Code_formulation
                         Select prod.Code_produit_national).ToList
                Else
                    x = (From prod In ListProdR
                         Where prod.Code_formulation = formule.Code_formulation
                         Select prod.Code_produit_regional).ToList
                End If

                If IsNothing(x) Or x.Count = 0 Then Couleur = 2

                formule.Couleur = Couleur
            Next
            'Mise à jour du tableau
            dgFormules.ItemsSource = Nothing
            dgFormules.ItemsSource = ListeFormules
        End If

    End Sub

#End Region

#Region "Fermeture de la fenêtre"

    ''' <summary>
    ''' Closes the window without saving; changes already saved by a drop or a transfer stay saved.
    ''' </summary>
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.Close()
    End Sub

#End Region

#Region "Autres Actions"


    ''' <summary>
    ''' Double-clicking the Source column (display index 1) copies ValeurSource into Valeur; the
    ''' Destination column (index 2) copies ValeurDestination. Since Valeur is what the transfer
    ''' writes, this picks the value per nutrient: with source 12 and destination 14, choosing
    ''' Destination makes the transfer write 14.
    ''' </summary>
    Private Sub DgDetailsMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgDetails.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(dgDetails.SelectedItem) Then Exit Sub
        If dgDetails.SelectedItem.Equals(Nothing) Or IsNothing(dgDetails.CurrentCell) Then Exit Sub

        Dim item As Nutriment = CType(dgDetails.SelectedItem, Nutriment)

        If IsNothing(item) Then Exit Sub

        If Not IsNothing(item) AndAlso Not IsNothing(dgDetails.CurrentCell) AndAlso Not IsNothing(dgDetails.CurrentCell.Column) AndAlso Not IsNothing(dgDetails.CurrentCell.Column.DisplayIndex) Then
            ' Columns are identified by display position, so reordering the columns in the XAML
            ' changes which values are copied.
            Select Case dgDetails.CurrentCell.Column.DisplayIndex
                Case 1      'Source
                    item.Valeur = item.ValeurSource
                Case 2      'Destination
                    item.Valeur = item.ValeurDestination
                Case Else
                    Exit Sub
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Opens the nutrient editor as a dialog and reloads the reference nutrient grid once it
    ''' closes.
    ''' </summary>
    Private Sub BtnNutrimentsClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnNutrimentsClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim p As New Param_Nutriment(Location.MONDIAL)
        p.Init(Me)
        Dim w As New WindowVide
        w.Content = p
        w.Owner = Me
        w.ShowDialog()
        ChargerListeNutriments()
    End Sub


#End Region

    ''' <summary>
    ''' Shows the source and destination captions when a product is selected. It reloads the product
    ''' nutrient table and fills the selected formula's comparison values against the selected
    ''' product. When the checkbox is ticked, the variables named Regional hold national rows.
    ''' </summary>
    Private Sub DgProduitsSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgProduits.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'SELECTION DE LA FORMULE CORRESPONDANT AU PRODUIT DANS LE DATAGRID DES FORMULES********************************************************************
        Dim listeProduitRegional As IList
        Dim listeNutrimentProduitRegional As IList
        If IsNothing(dgProduits.ItemsSource) = False Then

            Dim objProduit = dgProduits.SelectedItem

            If IsNothing(objProduit) Then
                txtValeurDestination.Visibility = Windows.Visibility.Collapsed
                txtValeurSource.Visibility = Windows.Visibility.Collapsed
            Else
                txtValeurDestination.Visibility = Windows.Visibility.Visible
                txtValeurSource.Visibility = Windows.Visibility.Visible
            End If
        Else
            txtValeurDestination.Visibility = Windows.Visibility.Collapsed
            txtValeurSource.Visibility = Windows.Visibility.Collapsed
        End If

        ' Re-read from the database on every selection change, so the destination values reflect
        ' the latest saves.
        If chkProduitsNationaux.IsChecked = True Then
            listeProduitRegional = db.ProduitNational.Where(Function(source) source.Code_pays = CODE_PAYS_BASE).Select(Function(source) source).ToList()
            listeNutrimentProduitRegional = db.NutrimentProduitNational.Where(Function(source) source.Code_pays = CODE_PAYS_BASE).Select(Function(source) source).ToList()
        Else
            listeProduitRegional = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
            listeNutrimentProduitRegional = db.NutrimentProduitRegional.Where(Function(source) source.Code_region = CODE_REGION_BASE).Select(Function(source) source).ToList()
        End If


        Dim formuleSelectionnee = dgFormules.SelectedItem
        Dim produit As Object = Nothing
        Dim listeNutrimentsProduit As IList = Nothing

        If chkProduitsNationaux.IsChecked Then
            produit = dgProduits.SelectedItem
            ' The casts assume the grid holds ProduitNational items when the checkbox is ticked
            ' and ProduitRegional items otherwise.
            If IsNothing(produit) = False Then listeNutrimentsProduit = listeNutrimentProduitRegional.Cast(Of Object).Where(Function(source) source.Code_produit_national = DirectCast(produit, ProduitNational).Code_produit_national And source.Code_pays = DirectCast(produit, ProduitNational).Code_pays).ToList()
        Else
            produit = dgProduits.SelectedItem
            If IsNothing(produit) = False Then listeNutrimentsProduit = listeNutrimentProduitRegional.Cast(Of Object).Where(Function(source) source.Code_produit_regional = DirectCast(produit, ProduitRegional).Code_produit_regional And source.Code_region = DirectCast(produit, ProduitRegional).Code_region).ToList()
        End If


        If IsNothing(produit) = False AndAlso IsNothing(formuleSelectionnee) = False AndAlso IsNothing(formuleSelectionnee.ListeNutriments) = False Then
            'Nutriments du produit
            For Each nut As Nutriment In formuleSelectionnee.ListeNutriments
                Dim CodeNut As Integer = nut.Code_nutriment
                ' ValeurSource is taken from the current Valeur, so it reflects any value already
                ' chosen by double-clicking in dgDetails.
                nut.ValeurSource = nut.Valeur

                If IsNothing(listeNutrimentsProduit) = False Then
                    Dim nutrimentProduit = (From source In listeNutrimentsProduit
                                           Where source.Code_nutriment = CodeNut
                                           Select source).SingleOrDefault

                    ' A nutrient the selected product lacks keeps its previous ValeurDestination.
                    If IsNothing(nutrimentProduit) = False Then
                        nut.ValeurDestination = nutrimentProduit.Valeur
                    End If
                End If
            Next
        End If
    End Sub

End Class
