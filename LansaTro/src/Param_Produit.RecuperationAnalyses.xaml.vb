' Handles the product sheet page's editing events and its import of lab analyses into the nutrient
' grid. Edits, option clicks and imports each end by asking ModificationApportee whether anything
' changed, then show or hide the save button to match. The import makes two passes over one
' tab-separated text file. BtnMiseAJourClick lists the distinct analyses and keeps the file name
' in _nomFichierRecuperation; BtnValiderRecuperationClick then reopens that file, finds the chosen
' chrono and writes its values into the grid items. DonneItem peels fields off a line one at a
' time, and Complete builds fixed-width list entries that the validation step reads back by
' position. The Loaded handlers fill the Navigation and Win fields, which hook the navigation and
' window-closing handlers that run through BtnFermerClick.
Imports LansaTro.Declarations
Imports LansaTro.FctsBDD
Imports LansaTro.NutrimentRepository
Imports System.Data.Linq
Imports Microsoft.Win32
Imports System.Linq
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Documents
Imports System.Reflection
Imports System.Windows.Navigation
Imports System.ComponentModel

Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Stamps the selected row with the owner code of the screen it is edited from: T for breeder,
    ''' R for regional and N for national, and always T for rows of the current ration. Other screen
    ''' locations leave the row unchanged. Each cast must match the row type bound for that screen,
    ''' so _ecranProduitEnCours and the grid source have to stay in step.
    ''' </summary>
    Private Sub DgNutrimentsCellEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgNutriments.CellEditEnding
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        If Not IsNothing(dgNutriments.SelectedItem) Then
            If Not TypeOf dgNutriments.SelectedItem Is NutrimentsRationEnCours Then
                Select Case _ecranProduitEnCours
                Case Location.ELEVEUR
                    CType(dgNutriments.SelectedItem, NutrimentProduit).Gere_par = "T"
                Case Location.REGIONAL
                    CType(dgNutriments.SelectedItem, NutrimentProduitRegional).Gere_par = "R"
                Case Location.NATIONAL
                    CType(dgNutriments.SelectedItem, NutrimentProduitNational).Gere_par = "N"
                End Select
            Else
                CType(dgNutriments.SelectedItem, NutrimentsRationEnCours).Gere_par = "T"
            End If
        End If

        ' The save button follows ModificationApportee after every change and is hidden whenever
        ' it reports nothing modified.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Changes no data itself; it only re-evaluates whether the save button should show.
    ''' </summary>
    Private Sub ChkMSClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        EcritFunctionName(MethodInfo.GetCurrentMethod())


        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    ''' <summary>
    ''' Shared by both price-basis options. IsChecked is nullable, and an unset value counts as
    ''' unchecked, so Prix_ms is False unless optMS is checked.
    ''' </summary>
    Private Sub OptMsClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optMS.Click, optMB.Click
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        If optMS.IsChecked Then
            ViewModel.ProduitEnCours.Prix_ms = True
        Else
            ViewModel.ProduitEnCours.Prix_ms = False
        End If

        ' When the product is open from a ration, the calculation copy in ProduitCalculInfoX gets
        ' the same basis so the ration figures use it too.
        If Not IsNothing(produitRation) Then
            produitRation.ProduitCalculInfoX.Prix_ms = ViewModel.ProduitEnCours.Prix_ms
        End If

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Opens the composition editor in a modal window owned by the main window. Breeder products
    ''' open straight away. Regional products are first saved through
    ''' EnregistrerModifications(False, False), and a failed save aborts before the editor opens.
    ''' National and other screens do nothing.
    ''' </summary>
    Private Sub BtnCompositionClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnComposition.Click
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim paramCompositionProduit As New Param_CompositionProduit

        If _ecranProduitEnCours = Location.ELEVEUR Then
            paramCompositionProduit.Init(Me, True, ViewModel.ProduitEnCours)
        ElseIf _ecranProduitEnCours = Location.REGIONAL Then
            If Not EnregistrerModifications(False, False) Then
                Exit Sub
            Else
                paramCompositionProduit.Init(Me, False, ViewModel.ProduitEnCours)
            End If
        Else
            Exit Sub
        End If

        Dim wvAffichageProduits As New WindowVide
        wvAffichageProduits.Owner = MyMainWindow
        wvAffichageProduits.Content = paramCompositionProduit
        wvAffichageProduits.ShowDialog()

    End Sub

    ''' <summary>
    ''' Same editor as BtnCompositionClick, but regional products open without a prior save and the
    ''' window shows in the taskbar.
    ''' </summary>
    Private Sub BtnDosagesClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDosages.Click
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim paramCompositionProduit As New Param_CompositionProduit
        If _ecranProduitEnCours = Location.ELEVEUR Then
            paramCompositionProduit.Init(Me, True, ViewModel.ProduitEnCours)
        ElseIf _ecranProduitEnCours = Location.REGIONAL Then
            paramCompositionProduit.Init(Me, False, ViewModel.ProduitEnCours)
        Else
            Exit Sub
        End If

        Dim wvAffichageProduits As New WindowVide
        wvAffichageProduits.Owner = MyMainWindow
        wvAffichageProduits.Content = paramCompositionProduit
        wvAffichageProduits.ShowInTaskbar = True
        ' ShowDialog waits, so the total below is read once the window is closed. The result
        ' does not reopen it.
        wvAffichageProduits.ShowDialog()

        ' The global rate text is compared to the number 100. Only that total passes silently; any
        ' other total tells the user the composition is incomplete and nutrients cannot be
        ' deduced.
        If paramCompositionProduit.txtTauxGlobal.Text = 100 Then
        Else
            MsgBox(Traduire("Impossible de déduire les nutriments !") & vbCr & Traduire("La composition est incomplète !"))
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Typing in the grid updates the save button as well, not only finished cell edits.
    ''' </summary>
    Private Sub DgNutrimentsKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles dgNutriments.KeyUp
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' The overlay border is shown whenever the form grid is disabled and hidden when it is
    ''' enabled.
    ''' </summary>
    Private Sub LayoutRootResultatsIsEnabledChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles grdFiche.IsEnabledChanged
        EcritFunctionName(MethodInfo.GetCurrentMethod())


        If grdFiche.IsEnabled Then
            UnenabledBorder.Visibility = Visibility.Hidden
        Else
            UnenabledBorder.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Opens the copy picker over the page for the source type chosen in the combo box. The overlay
    ''' is shown first to block the page until the picker raises Fermer or Valider, both of which
    ''' collapse it again.
    ''' </summary>
    Private Sub BtnCopierProduitClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopierProduit.Click

        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' An empty selection leaves the picker closed and the overlay hidden.
        If cboCopieProduit.SelectedItem = "" Then Exit Sub
        UnenabledBorder.Visibility = Visibility.Visible

        ' Matches on translated labels, so these strings must equal the combo box items after
        ' Traduire. "Produit client" maps to the regional location. An unmatched label still shows
        ' the picker, but its list is not reloaded.
        Select Case cboCopieProduit.SelectedItem
            Case Traduire("Produit mondial")
                optCopieProduitExistant.ChargerListeProduit(Location.MONDIAL)
            Case Traduire("Produit national")
                optCopieProduitExistant.ChargerListeProduit(Location.NATIONAL)
            Case Traduire("Produit éleveur")
                optCopieProduitExistant.ChargerListeProduit(Location.ELEVEUR)
            Case Traduire("Produit client")
                optCopieProduitExistant.ChargerListeProduit(Location.REGIONAL)
        End Select

        optCopieProduitExistant.Visibility = Visibility.Visible
        optCopieProduitExistant.txtNom.Focus()

    End Sub

    Private Sub OptCopieProduitExistantFermer(ByVal sender As Object, ByVal e As System.EventArgs) Handles optCopieProduitExistant.Fermer
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' Cancelling the picker while it was opened for a new product, not a modification, also
        ' runs the page's close routine.
        If optCopieProduitExistant.creationProduit And Not optCopieProduitExistant.modificationProduit Then
            BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If

        optCopieProduitExistant.Visibility = Visibility.Collapsed
        UnenabledBorder.Visibility = Visibility.Collapsed
    End Sub

    Private Sub OptCopieProduitExistantValider(ByVal sender As Object, ByVal e As System.EventArgs) Handles optCopieProduitExistant.Valider
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        optCopieProduitExistant.Visibility = Visibility.Collapsed
        UnenabledBorder.Visibility = Visibility.Collapsed

        ' Nothing is copied when no source product was picked; the picker and overlay are already
        ' closed at this point.
        If Not IsNothing(optCopieProduitExistant.ProduitCopieEnCours) Then
            ' A breeder product copied into the breeder screen goes through
            ' CopierProduitTechnicien; every other source type goes through CopierProduitExistant
            ' with that type.
            If EcranProduitEnCours = Location.ELEVEUR And optCopieProduitExistant.typeProduitCopie = Location.ELEVEUR Then
                CopierProduitTechnicien(optCopieProduitExistant.ProduitCopieEnCours)
            Else
                CopierProduitExistant(optCopieProduitExistant.ProduitCopieEnCours, optCopieProduitExistant.typeProduitCopie)
            End If
            ucBandeauButtons.AfficherBtnEnregistrer()
            ViewModel.EstCopie = True
            lblProduitOrigine.Text = ViewModel.NomProduitOrig
            ' An origin name makes the origin area visible. On the breeder screen with
            ' OrigineRequise, the button is relabelled Modifier origine, the copy-from area is
            ' hidden and the deactivate box is enabled. Otherwise the button reads Détacher and
            ' copy-from stays available.
            If lblProduitOrigine.Text <> "" Then
                grdOrigine.Visibility = Visibility.Visible
                If EcranProduitEnCours = Location.ELEVEUR AndAlso OrigineRequise Then
                    chkDesactif.IsEnabled = True
                    btnDetacher.Content = Traduire("Modifier origine")
                    grdCopierDepuis.Visibility = Visibility.Collapsed
                Else
                    btnDetacher.Content = Traduire("Détacher")
                    grdCopierDepuis.Visibility = Visibility.Visible
                End If
            Else
                grdOrigine.Visibility = Visibility.Collapsed
                ' With no origin, a breeder product that is obsolete and requires an origin gets
                ' its deactivate box locked.
                If EcranProduitEnCours = Location.ELEVEUR AndAlso ViewModel.ProduitEnCours.Obsolete AndAlso OrigineRequise Then
                    chkDesactif.IsEnabled = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Navigating away runs the close routine, and a False result cancels the navigation. On
    ''' success the WithEvents field is cleared, which unhooks this handler so later navigations no
    ''' longer pass through it.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles Navigation.Navigating
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            Navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' Storing NavigationService in the WithEvents field is what hooks
        ' NavigationServiceNavigating.
        Navigation = NavigationService
        If Not IsNothing(Navigation) Then
            ' Dropping the most recent journal entry stops Back from returning to the page that
            ' opened this one.
            Navigation.RemoveBackEntry()
        End If
    End Sub

    Private Sub FormeClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Win.Closing
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' When _abandonner is set, the close routine is skipped and the window closes without
        ' running it.
        If Not _abandonner Then
            If Not BtnFermerClick(Me, New RoutedEventArgs) Then
                e.Cancel = True
            End If
        End If
        ' The calling ration is refreshed and fully recalculated whether or not the close was
        ' cancelled above.
        If Not IsNothing(ParentPage) Then
            If TypeOf ParentPage Is CalculRation Then
                ParentPage.RafraichitContenuRation()
                If Not IsNothing(rationEnCours) Then
                    rationEnCours.RecalculeTout()
                End If
            End If
        End If
    End Sub

    Private Sub FormeLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' Assigning the page's parent to the WithEvents field hooks FormeClosing to that parent's
        ' Closing event.
        Win = Me.Parent
        txtRecherche.Focus()
    End Sub

    Private Sub BtnImprimerListeClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' The list state prints the whole product list for the current location. Any other state
        ' prints the open product's sheet, including the rows currently in the nutrient grid.
        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                Impression.ImprimerListeProduits(_ecranProduitEnCours)
            Case Else
                Dim codeProduit As Integer = ViewModel.CodeProduit
                Impression.ImprimeFicheProduit(ViewModel.ProduitEnCours, codeProduit, _ecranProduitEnCours,
                                               dgNutriments.ItemsSource)
        End Select
    End Sub

    Private Sub BtnMiseAJourClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnMiseAJourClick
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' Picks a lab results text file and lists the distinct analyses in it. A single analysis
        ' is imported directly; otherwise the list is shown for the user to choose.
        Dim openFileDialog As New OpenFileDialog()
        openFileDialog.Filter = "Texte (*.txt)|*.txt"
        openFileDialog.FilterIndex = 0
        openFileDialog.Multiselect = False
        openFileDialog.Title = Traduire("Récupération laboratoire externe")
        ' Starts in the last-used import folder when it still exists, otherwise in the base
        ' folder. With both empty, the dialog keeps its own default.
        If Not REP_SUNOPSIS = "" Then
            If IO.Directory.Exists(REP_SUNOPSIS) Then
                openFileDialog.InitialDirectory = IO.Path.GetFullPath(REP_SUNOPSIS)
            Else
                If Not REPERTOIRE_BASE = "" Then
                    openFileDialog.InitialDirectory = IO.Path.GetFullPath(REPERTOIRE_BASE)
                End If
            End If
        Else 'le dernier répertoire utilisé n'existe pas
            If Not REPERTOIRE_BASE = "" Then
                openFileDialog.InitialDirectory = IO.Path.GetFullPath(REPERTOIRE_BASE)
            End If
        End If
        If openFileDialog.ShowDialog.GetValueOrDefault Then
            If openFileDialog.CheckPathExists Then
                _nomFichierRecuperation = openFileDialog.FileName
                Dim chaine As String
                Dim listeAnalyse As New List(Of String)
                Dim nom As String
                Dim nomexploit As String
                Dim typeLigne As String
                ' Keeps the folder part of the chosen path, for example C:\Labo\res.txt gives
                ' C:\Labo. It is written to the ini file's APPLICATIONS section for the next
                ' import.
                REP_SUNOPSIS = Left(openFileDialog.FileName, InStrRev(openFileDialog.FileName, "\") - 1)
                WritePrivateProfileString("APPLICATIONS", "REP_SUNOPSIS", REP_SUNOPSIS, NOM_FICHIER_INI)
                Mouse.OverrideCursor = Cursors.Wait
                Try
                    ' Each line is tab-separated. Field 1 is the line type, fields 2 to 4 are
                    ' ignored, field 5 goes to nomexploit and field 6 to nom. Lines typed ELEVEUR
                    ' are skipped.
                    Using streamReader As New IO.StreamReader(_nomFichierRecuperation)
                        While Not streamReader.EndOfStream
                            chaine = streamReader.ReadLine()
                            typeLigne = DonneItem(chaine)
                            If typeLigne = "ELEVEUR" Then
                                'on passe la ligne si elle est du type "ELEVEUR"
                                Continue While
                            End If
                            ' These three calls discard fields 2 to 4 before fields 5 and 6 are
                            ' read.
                            DonneItem(chaine)
                            DonneItem(chaine)
                            DonneItem(chaine)
                            nomexploit = DonneItem(chaine)
                            nom = DonneItem(chaine)
                            ' The list entry is fixed width: the type padded or cut to 35
                            ' characters, then nom to 15, then nomexploit as is, so characters 36
                            ' to 50 always hold nom. Duplicate entries and lines missing nom or
                            ' nomexploit are left out.
                            If Not listeAnalyse.Contains(Complete(typeLigne, 35) & Complete(nom, 15) & nomexploit) And
                               nom <> "" And nomexploit <> "" Then
                                listeAnalyse.Add(Complete(typeLigne, 35) & Complete(nom, 15) & nomexploit)
                            End If
                        End While

                        Mouse.OverrideCursor = Cursors.Arrow
                        If listeAnalyse.Count <> 0 Then
                            ' A single analysis is selected and imported at once through the
                            ' validate handler, without showing the choice panel.
                            If listeAnalyse.Count = 1 Then
                                lvRecuperation.ItemsSource = listeAnalyse
                                lvRecuperation.SelectedIndex = 0
                                BtnValiderRecuperationClick(ucBandeauButtonsRecuperation.btnValider, New Windows.RoutedEventArgs)
                            Else
                                BorderRecuperation.Visibility = Visibility.Visible
                                lvRecuperation.ItemsSource = listeAnalyse
                            End If
                        Else
                            BorderRecuperation.Visibility = Visibility.Collapsed
                            FunctionsApplication.MsgBox(Traduire("Aucune analyse dans ce fichier !"))
                            Mouse.OverrideCursor = Cursors.Arrow
                        End If
                    End Using
                Catch ex As Exception
                    ' Any error while reading or importing is reported, and the wait cursor is
                    ' restored.
                    ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                    Mouse.OverrideCursor = Cursors.Arrow
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed text before the first tab and removes it, with the tab, from the
    ''' caller's string. For "A&lt;tab&gt;B&lt;tab&gt;C", successive calls return A, B and C and
    ''' leave "". With no tab, the whole trimmed string is returned. An empty or Nothing string
    ''' returns "" and becomes "", so reading past the last field just yields empty strings.
    ''' </summary>
    Public Function DonneItem(ByRef chaine As String) As String

        Dim Position As Integer
        Dim item As String

        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Position = InStr(chaine, vbTab)
        If Position = 0 Then
            Position = Len(chaine) + 1
        End If
        item = Trim(Left(chaine, Position - 1))
        If Position < Len(chaine) Then
            chaine = Right(chaine, Len(chaine) - Position)
        Else
            chaine = ""
        End If
        Return item

    End Function

    ''' <summary>
    ''' Pads with spaces or cuts so the result is exactly nbCAR characters. Complete("AB", 5) gives
    ''' "AB" plus three spaces, and Complete("ABCDEFG", 5) gives "ABCDE". Nothing counts as length 0
    ''' and yields nbCAR spaces.
    ''' </summary>
    Public Function Complete(ByVal chaine As String, ByVal nbCAR As Integer) As String
        Dim CompteCAR As Integer

        EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' Numeric text is first rewritten through Str and Trim, so its padded width is based on
        ' that form rather than on the characters read from the file.
        If IsNumeric(chaine) And Len(chaine) > 0 Then
            chaine = Trim(Str(chaine))
            If Left(chaine, 2) = " ." Then
                chaine = "0" & Mid(chaine, 2)
            End If
        End If

        If Not IsNothing(chaine) Then
            CompteCAR = Len(chaine)
        Else
            CompteCAR = 0
        End If

        If CompteCAR < nbCAR Then
            Complete = chaine & Space(nbCAR - CompteCAR)
        Else
            If CompteCAR > nbCAR Then
                Complete = Left(chaine, nbCAR)
            Else
                Complete = chaine
            End If
        End If

    End Function

    ''' <summary>
    ''' Second pass of the import: takes the chrono from the selected list entry, reopens the file
    ''' and, after the user confirms, copies that chrono's values into matching grid rows.
    ''' </summary>
    Private Sub BtnValiderRecuperationClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtonsRecuperation.BtnValiderClick
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim ligne As String = ""
        Dim trouve As Boolean
        Dim nutr_labo = ""
        Dim typelabo = ""
        Dim chrono As String
        Dim unite As String
        Dim nomparam As String

        Dim listenutriments = dgNutriments.ItemsSource
        ' The nutrient parameters supply the display names to match and the coefficient applied to
        ' lab values.
        Dim parametresNutriments = NutrimentRepository.GetElementsFormulation()
        Dim nomRechSession = ""

        If IsNothing(lvRecuperation.SelectedItem) Then
            FunctionsApplication.MsgBox(Traduire("Indiquez un code chrono !"))
        Else
            ' Characters 36 to 50 of the entry are the padded nom field built by Complete, trimmed
            ' back to the chrono.
            chrono = Trim(Mid(CType(lvRecuperation.SelectedItem, String), 36, 15))

            Using fichierSource = New IO.StreamReader(_nomFichierRecuperation)

                trouve = False
                ' Scans until a line whose field 6 equals the chrono. Both sides go through Val,
                ' so "0012" and "12" match. Reading stops on that line with fields 1 to 6 already
                ' consumed, and its remaining fields belong to the first nutrient.
                While Not fichierSource.EndOfStream And Not trouve
                    ligne = fichierSource.ReadLine
                    nomRechSession = DonneItem(ligne)

                    DonneItem(ligne)
                    DonneItem(ligne)
                    DonneItem(ligne)

                    typelabo = DonneItem(ligne)
                    nutr_labo = DonneItem(ligne)
                    If Val(nutr_labo) = Val(chrono) Then
                        trouve = True
                    End If
                End While
                If trouve Then
                    ' The confirmation shows field 5 as the name and field 1 as the farm name.
                    ' Answering No leaves the grid untouched.
                    If FunctionsApplication.MsgBox(
                        Traduire("Etes-vous bien sûr de vouloir récupérer le chrono du labo : ") & chrono &
                        vbCr & "(" & Traduire("Nom") & " = " & typelabo & ", " & Traduire("nom exploitation") & " = " &
                        nomRechSession & ")", MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then
                        Dim enCours As Boolean = False

                        ' One line per nutrient: field 7 is ignored, field 8 is the parameter
                        ' display name and field 9 the value. Lines are consumed while field 6
                        ' keeps the same chrono, so a chrono's lines must be consecutive. The
                        ' first line of another chrono, or the end of the file, ends the import.
                        While Val(nutr_labo) = Val(chrono) And Not enCours
                            DonneItem(ligne)
                            nomparam = DonneItem(ligne)
                            Dim parametre As ParametresNutriment = (From nutr In parametresNutriments
                                                                    Where nutr.Nom_affichage = nomparam
                                                                    Select nutr).FirstOrDefault

                            ' Names unknown to the parameters or absent from the grid are skipped,
                            ' and an empty value leaves the existing one in place.
                            If Not IsNothing(parametre) Then
                                Dim nutriment = (From nutr In listenutriments.Cast(Of Object)()
                                                 Where nutr.Nom_affichage = parametre.Nom_affichage
                                                 Select nutr).FirstOrDefault
                                If Not IsNothing(nutriment) Then
                                    unite = DonneItem(ligne)
                                    If unite <> "" Then
                                        ' The value is scaled by the parameter's lab coefficient
                                        ' and Ms is set; for example "12.5" with Coeff_labo 10
                                        ' stores 125. Val reads a period as the decimal separator.
                                        ' The row is then stamped with the current screen's owner
                                        ' code, as in DgNutrimentsCellEditEnding.
                                        nutriment.Valeur = Val(unite)*parametre.Coeff_labo
                                        nutriment.Ms = True
                                        Select Case EcranProduitEnCours
                                            Case Location.ELEVEUR
                                                nutriment.Gere_par = "T"
                                            Case Location.REGIONAL
                                                nutriment.Gere_par = "R"
                                            Case Location.NATIONAL
                                                nutriment.Gere_par = "N"
                                        End Select
                                    End If
                                End If
                            End If
                            ' Reads the next line and consumes fields 1 to 6, keeping field 6 for
                            ' the loop test. Its remaining fields are read at the top of the next
                            ' pass.
                            If Not fichierSource.EndOfStream Then
                                ligne = fichierSource.ReadLine
                                DonneItem(ligne)
                                DonneItem(ligne)
                                DonneItem(ligne)
                                DonneItem(ligne)
                                DonneItem(ligne)
                                nutr_labo = DonneItem(ligne)
                            Else
                                enCours = True 'c'est la fin du fichier...
                            End If
                        End While

                        BorderRecuperation.Visibility = Visibility.Collapsed
                        ' Clearing and then restoring ItemsSource makes the grid rebuild its rows,
                        ' so values written straight into the items appear.
                        dgNutriments.ItemsSource = Nothing
                        dgNutriments.ItemsSource = listenutriments
                    End If
                Else
                    FunctionsApplication.MsgBox(Traduire("Désolé, mais ce chrono n'existe pas dans ce fichier !"))
                End If
            End Using
        End If

        ' Runs whatever the outcome, including a declined or unknown chrono.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub


    ''' <summary>
    ''' Closing the analysis list leaves the grid and the stored file name as they are.
    ''' </summary>
    Private Sub BtnFermerRecuperationClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtonsRecuperation.BtnFermerClick
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        BorderRecuperation.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Hides the lock panel and changes nothing else.
    ''' </summary>
    Private Sub BtnFermerVerrouClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtonsVerrou.BtnFermerClick
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        BorderVerrou.Visibility = Visibility.Collapsed
    End Sub

End Class
