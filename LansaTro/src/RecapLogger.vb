' Builds a recap Excel workbook for one ration through late-bound COM automation, so every sheet
' and cell is reached as Object at run time. LogRation copies the workbook template to the desktop
' and attaches to a running Excel or starts one. It then opens the copy and passes it to
' RemplitDonnCalcul, which fills the DonnCalculs sheet through three fillers. All fillers and
' Print methods read the ration from the rationEnCours field, which LogRation sets, so they must
' run after it. The Print methods add sheets to the active workbook and stack label/value rows
' with AddInfo and a row counter passed ByRef.
Imports System.Reflection
Public Class RecapLogger
    ''' <summary>
    ''' Ration being written, assigned by LogRation and read by every filler and Print method; while
    ''' it is still Nothing those methods fail on first access.
    ''' </summary>
    Dim rationEnCours As Ration
    ''' <summary>
    ''' Sheet that AddRationLigne writes to, set by PrintRation; it is untyped, so its Cells calls
    ''' are resolved at run time.
    ''' </summary>
    Dim _feuilleEnCours
    Dim _enteteEnCours As String
    Dim _valeurEnCours As String
    ''' <summary>
    ''' Next row on _feuilleEnCours; AddInfo advances it through its ByRef parameter, one row per
    ''' AddRationLigne call.
    ''' </summary>
    Dim _counterEnCours As Integer
    ''' <summary>
    ''' True only while PrintRation is inside RecalculeTout; AddRationLigne ignores calls when it is
    ''' False.
    ''' </summary>
    Dim _printEnCours As Boolean = False
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Rebuilds RECAP.xls on the desktop from the template, fills it from the ration, saves and
    ''' closes it, then opens the saved file with its associated application. Any failure after the
    ''' copy is caught here: the workbook is closed unsaved, and the error message is shown.
    ''' </summary>
    Public Sub LogRation(ByVal ration As Ration)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        rationEnCours = ration
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        Dim Nomtemplate As String = ""
        Dim excelStart As Boolean
        Dim caller
        Dim releaseRessource As Boolean
        Dim Resultat As Integer
        Dim TemplateOK As Boolean = False
        Dim CREATE As Boolean
        Dim CREER_NEWTEMPLATE As Boolean = False
        Dim liste_parametres As New List(Of String)
        Dim ExcelFound As Boolean
        Dim app
        Try
            Dim fichierRecap As String = REP_BUREAU & "/RECAP.xls"
            'on supprime le fichier temporaire s'il existe
            If Dir(fichierRecap) <> "" Then
                Kill(fichierRecap)
            End If

            ' The template folder is found three directory levels above REP_EXECUTABLE: GetParent
            ' gives one level and each Parent adds another.
            Dim repSources As String = IO.Directory.GetParent(REP_EXECUTABLE).Parent.Parent.FullName
            'on recopie le fichier original dans le dossier resultat

            IO.File.Copy(repSources & "/Ressources/RECAP SDIFEED 2.0.xls", fichierRecap)

            Resultat = 56 'detection de la version d excel
            ExcelFound = True
            releaseRessource = False
            Try
                CREER_NEWTEMPLATE = False
                ' GetObject with no path returns an Excel instance that is already running and
                ' throws when there is none; the Catch below turns that throw into the signal to
                ' start a new instance.
                app = GetObject(, "Excel.Application")
                'On vérifie la version d'Excel
                ControleVersionExcel(app)
            Catch ex As Exception
                'cas ou Excel n'est pas ouvert
                CREER_NEWTEMPLATE = True
            End Try
            If CREER_NEWTEMPLATE = True Then
                Try
                    ' If Excel cannot be created either, ExcelFound becomes False, and the
                    ' workbook steps are skipped in favour of the message further down.
                    app = CreateObject("Excel.Application")
                    ' The flag marks the instance as ours, so Quit and release run only on an
                    ' Excel this method started, never on one the user already had open.
                    releaseRessource = True 'on a cree l'excel application alors on doit le liberer apres
                Catch ex As Exception
                    ExcelFound = False
                End Try
            End If

            If ExcelFound = True Then
                ' Workbooks.Open makes the opened copy the active workbook, so the later
                ' ActiveWorkbook calls act on this file.
                caller = app.Workbooks.Open(fichierRecap)
                RemplitDonnCalcul(caller)
                'On sauvegarde
                If VERSION_EXCEL = "2007" Or VERSION_EXCEL = "2010" Then
                    app.ActiveWorkbook.Save()
                Else
                    app.ActiveWorkbook.Save()
                End If
                ' On ferme le fichier associé 
                app.ActiveWorkbook.Close(False)
                If releaseRessource = True Then
                    app.QUIT()
                    ReleaseObject(app)
                End If
                ' The workbook is closed first, then the saved file is opened through the shell
                ' with its associated application.
                System.Diagnostics.Process.Start(fichierRecap)
                CREATE = True
            Else
                MsgBox(Traduire("Impossible de trouver EXCEL sur ce PC !"))
            End If
        Catch ex As Exception
            ' This cleanup can fail too: app may be Nothing or have no active workbook if the
            ' error came early. Its own errors are swallowed so that the original exception is the
            ' one logged.
            Try
                'On ferme le fichier associé 
                app.ActiveWorkbook.Close(False)
                If releaseRessource = True Then
                    app.QUIT()
                    ReleaseObject(app)
                End If
            Catch ex0 As Exception

            End Try
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub
    ''' <summary>
    ''' The three fillers write separate areas of DonnCalculs: A1, columns 2 and 5, and column 9.
    ''' Their call order therefore does not change the result. The sheet is found by name, so the
    ''' template must contain "DonnCalculs".
    ''' </summary>
    Private Sub RemplitDonnCalcul(ByVal wb)
        Dim feuille = wb.Sheets("DonnCalculs")
        RemplitProduction(feuille)
        RemplitCriteres(feuille)
        RemplitListeProduits(feuille)

    End Sub
    ''' <summary>
    ''' Writes production, breeding and fattening criteria and the current step's indicators and
    ''' nutrients into fixed cells of columns 2 and 5. Any missing link in the CriteresViewModel or
    ''' EtapeEnCours chains throws, and LogRation's Catch handles it.
    ''' </summary>
    Private Sub RemplitCriteres(ByVal feuille As Object)
        feuille.Cells(21, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.PL
        feuille.Cells(23, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.PV
        feuille.Cells(24, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.TP
        feuille.Cells(25, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.TB
        feuille.Cells(26, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.GMQ
        feuille.Cells(27, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.RapportMSFIMSTI
        feuille.Cells(28, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.PctPrimip
        feuille.Cells(29, 2).Value = rationEnCours.CriteresViewModel.criteresProduction.AgeVel1

        ' Row 4 gets one of two French labels, chosen by the Boolean.
        If rationEnCours.CriteresViewModel.criteresProduction.Dispersion_elevee Then
            feuille.Cells(4, 2).Value = "élevée"
        Else
            feuille.Cells(4, 2).Value = "faible"
        End If

        feuille.Cells(12, 2).Value = rationEnCours.CriteresViewModel.criteresElevage.EffetEnvironnement
        feuille.Cells(13, 2).Value = rationEnCours.CriteresViewModel.criteresElevage.PotentielGenetique
        ' Only an exact 0 gives "Non"; any other value, negative ones included, gives "Oui".
        If rationEnCours.CriteresViewModel.criteresElevage.EffetAdaptation = 0 Then
            feuille.Cells(14, 2).Value = "Non"
        Else
            feuille.Cells(14, 2).Value = "Oui"
        End If
        ' OrElse short-circuits, so a Nothing at any level of the chain leads to the blanking
        ' branch instead of a null dereference.
        If Not (IsNothing(rationEnCours.PeriodeEngraissementViewModel) OrElse IsNothing(rationEnCours.PeriodeEngraissementViewModel.Donnees) OrElse IsNothing(rationEnCours.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi)) Then
            ' Code 1 and code 2 have their own labels; every other value, including 0, falls to
            ' "fin".
            If rationEnCours.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi.Code_periode_engraissement = 1 Then
                feuille.Cells(24, 5).Value = "début"
            ElseIf rationEnCours.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi.Code_periode_engraissement = 2 Then
                feuille.Cells(24, 5).Value = "milieu"
            Else
                feuille.Cells(24, 5).Value = "fin"
            End If
            feuille.Cells(25, 5).Value = rationEnCours.CriteresViewModel.criteresProduction.PV
            feuille.Cells(26, 5).Value = rationEnCours.CriteresViewModel.criteresEconomiques.PVcarc
            feuille.Cells(27, 5).Value = rationEnCours.CriteresViewModel.criteresEconomiques.Rendement
            ' Indexes 0 to 2 require ListePeriodesEngraissement to hold at least three entries;
            ' with fewer, an out-of-range exception reaches LogRation's Catch.
            feuille.Cells(28, 5).Value = rationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement(0).PV
            feuille.Cells(29, 5).Value = rationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement(1).PV
            feuille.Cells(30, 5).Value = rationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement(2).PV
            feuille.Cells(31, 5).Value = rationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement(0).GMQ
            feuille.Cells(32, 5).Value = rationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement(1).GMQ
            feuille.Cells(33, 5).Value = rationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement(2).GMQ
        Else
            ' The ten cells are blanked so that template content in E24:E33 does not survive when
            ' there is no fattening period.
            feuille.Cells(24, 5).Value = ""
            feuille.Cells(25, 5).Value = ""
            feuille.Cells(26, 5).Value = ""
            feuille.Cells(27, 5).Value = ""
            feuille.Cells(28, 5).Value = ""
            feuille.Cells(29, 5).Value = ""
            feuille.Cells(30, 5).Value = ""
            feuille.Cells(31, 5).Value = ""
            feuille.Cells(32, 5).Value = ""
            feuille.Cells(33, 5).Value = ""
        End If
        feuille.Cells(40, 2).Value = rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GpH
        feuille.Cells(41, 2).Value = rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL
        feuille.Cells(44, 2).Value = rationEnCours.EtapeEnCours.Donnees.Apports.MSTI
        ' CC is turned into a percentage of its complement; for example CC = 0.35 gives (1 - 0.35)
        ' * 100 = 65.
        feuille.Cells(45, 2).Value = (1 - rationEnCours.EtapeEnCours.Donnees.Apports.CC) * 100
        ' Each nutrient code listed below has its own fixed row, from B46 to B65. Codes not listed
        ' are skipped. If a code appears twice, the later entry overwrites the earlier one. Rows
        ' whose code is absent keep whatever the template holds, since nothing clears them first.
        For i = 0 To rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours.Count - 1
            Select Case rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Code_nutriment
                Case 73
                    feuille.Cells(46, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 23
                    feuille.Cells(47, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 20 'NEL_vl
                    feuille.Cells(48, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 21 'NEV_vl
                    feuille.Cells(49, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 6
                    feuille.Cells(50, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 35
                    feuille.Cells(51, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 152
                    feuille.Cells(52, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 36
                    feuille.Cells(53, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 37
                    feuille.Cells(54, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 81
                    feuille.Cells(55, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 82
                    feuille.Cells(56, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 127
                    feuille.Cells(57, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 98
                    feuille.Cells(58, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 3
                    feuille.Cells(59, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 33
                    feuille.Cells(60, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 39
                    feuille.Cells(61, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 31
                    feuille.Cells(62, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 32
                    feuille.Cells(63, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 42
                    feuille.Cells(64, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
                Case 34
                    feuille.Cells(65, 2).Value = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours(i).Valeur
            End Select
        Next
    End Sub
    Private Sub RemplitListeProduits(ByVal feuille As Object)
        Dim indexMSFI As Integer = 0
        Dim indexMineraux As Integer = 0
        Dim row As Integer = 6
        ' Clears I6:I47 so that an earlier ration cannot leave values behind. The range covers
        ' every block, the last one being rows 41 to 47.
        Do While (row <= 47)
            feuille.Cells(row, 9).Value = ""
            row = row + 1
        Loop
        

        For Each produitEC As ProduitCalcul In rationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
            ' index stays 0 when a product gets no block, whether it is a mineral or past the
            ' limit; the test below uses that 0 to skip the nutrient rows.
            Dim index As Integer = 0
            If produitEC.ProduitX.EstUnTypeMSFI() Then
                If indexMSFI < 2 Then
                    ' MSFI block k starts at 7 + 10k: quantity on its first row, then
                    ' ingestibility name, then category name. Nutrient rows start 3 rows lower, so
                    ' for k = 0 that is row 10.
                    feuille.Cells(7 + 10 * indexMSFI, 9).Value = produitEC.Quantite_MS
                    feuille.Cells(7 + 10 * indexMSFI + 1, 9).Value = produitEC.ProduitX.CategorieX.IngestibiliteX.Nom
                    feuille.Cells(7 + 10 * indexMSFI + 2, 9).Value = produitEC.ProduitX.CategorieX.Nom
                    index = 7 + 10 * indexMSFI + 3
                    indexMSFI = indexMSFI + 1
                End If
            Else
                If produitEC.ProduitX.EstUnTypeMineral = False Then
                    ' The test allows counter values 0, 1 and 2, so three blocks fit; their base
                    ' rows are 27 + 7k, which gives 27, 34 and 41.
                    If (indexMineraux <= 2) Then
                        ' Non-MSFI products show their quantity as MB, where MSFI products use MS.
                        ' Their nutrient rows start one row below the quantity.
                        feuille.Cells(27 + 7 * indexMineraux, 9).Value = produitEC.Quantite_MB
                        index = 27 + 7 * indexMineraux + 1
                        indexMineraux = indexMineraux + 1
                    End If

                End If
            End If
            ' Nutrient rows are written only for products that received a block, with index > 0,
            ' and never for minerals.
            If produitEC.ProduitX.EstUnTypeMineral = False AndAlso index > 0 Then
                'Recherche des nutriments EB
                Dim nourrir = (From n In rationEnCours.ListeNutrimentsEnCours Where n.Code_nutriment = 1 And n.Code_produit = produitEC.Code_produit Select n).FirstOrDefault

                If Not IsNothing(nourrir) Then
                    'Nec
                    feuille.Cells(index, 9).Value = nourrir.Valeur
                Else
                    feuille.Cells(index, 9).Value = "" 'pour eviter que les cellules précédentes ne soient pas effacées
                End If

                'recherche des nutriments DCAD -33
                Dim nutrim = (From n In rationEnCours.ListeNutrimentsEnCours Where n.Code_nutriment = 10 And n.Code_produit = produitEC.Code_produit Select n).FirstOrDefault
                If Not IsNothing(nutrim) Then
                    ' Wherever both exist, MSFI products take the MS value and other products take
                    ' the MB value.
                    If (produitEC.ProduitX.EstUnTypeMSFI()) Then
                        'Ms
                        feuille.Cells(index + 1, 9).Value = nutrim.ValeurMS
                    Else
                        'Mb
                        feuille.Cells(index + 1, 9).Value = nutrim.ValeurMB
                    End If
                Else
                    feuille.Cells(index + 1, 9).Value = "" 'pour eviter que les cellules précédentes ne soient pas effacées
                End If
                'Recherche des nutriments DCAD +33
                Dim nutrime33 = (From n In rationEnCours.ListeNutrimentsEnCours Where n.Code_nutriment = 11 And n.Code_produit = produitEC.Code_produit Select n).FirstOrDefault
                If Not IsNothing(nutrime33) Then
                    If (produitEC.ProduitX.EstUnTypeMSFI()) Then
                        'Ms
                        feuille.Cells(index + 2, 9).Value = nutrime33.ValeurMS
                    Else
                        'Mb
                        feuille.Cells(index + 2, 9).Value = nutrime33.ValeurMB
                    End If
                Else
                    feuille.Cells(index + 2, 9).Value = "" 'pour eviter que les cellules précédentes ne soient pas effacées
                End If
                'Recherche des nutriments MAD
                Dim nutrimMAD As NutrimentsRationEnCours = (From n In rationEnCours.ListeNutrimentsEnCours Where n.Code_nutriment = 35 And n.Code_produit = produitEC.Code_produit Select n).FirstOrDefault
                ' MSFI trace with base 10: rows 10, 11 and 12 are done, so index becomes 13. The
                ' MAD value goes to 13 and index moves to 14. The next three values go to 14, 15
                ' and 16, the block's last row.
                index = index + 3
                If Not IsNothing(nutrimMAD) Then
                    ' The MAD row exists only for MSFI products. For others, index is not advanced
                    ' here, so their 7-row block ends at base + 6: for base 27, the last three
                    ' nutrients land on rows 31, 32 and 33.
                    If (produitEC.ProduitX.EstUnTypeMSFI()) Then
                        'Ms
                        feuille.Cells(index, 9).Value = nutrimMAD.ValeurMS
                        index = index + 1
                    End If
                Else
                    If (produitEC.ProduitX.EstUnTypeMSFI()) Then
                        'Ms
                        feuille.Cells(index + 3, 9).Value = ""
                        index = index + 1
                    End If

                End If
                'Recherche des nutriments Ampho
                Dim nutriment = (From n In rationEnCours.ListeNutrimentsEnCours Where n.Code_nutriment = 137 And n.Code_produit = produitEC.Code_produit Select n).FirstOrDefault
                If Not IsNothing(nutriment) Then
                    If (produitEC.ProduitX.EstUnTypeMSFI()) Then
                        'Ms
                        feuille.Cells(index, 9).Value = nutriment.ValeurMS
                    Else
                        'Mb
                        feuille.Cells(index, 9).Value = nutriment.ValeurMB
                    End If
                Else
                    feuille.Cells(index, 9).Value = "" 'pour eviter que les cellules précédentes ne soient pas effacées
                End If
                'Recherche des nutriments Vitamine A
                Dim nutriment81 = (From n In rationEnCours.ListeNutrimentsEnCours Where n.Code_nutriment = 81 And n.Code_produit = produitEC.Code_produit Select n).FirstOrDefault
                If Not IsNothing(nutriment81) Then
                    If (produitEC.ProduitX.EstUnTypeMSFI()) Then
                        'Ms
                        feuille.Cells(index + 1, 9).Value = nutriment81.ValeurMS
                    Else
                        'Mb
                        feuille.Cells(index + 1, 9).Value = nutriment81.ValeurMB
                    End If
                Else
                    feuille.Cells(index + 1, 9).Value = "" 'pour eviter que les cellules précédentes ne soient pas effacées        
                End If
                'Recherche des nutriments Vitamine E
                Dim nutriment82 = (From n In rationEnCours.ListeNutrimentsEnCours Where n.Code_nutriment = 82 And n.Code_produit = produitEC.Code_produit Select n).FirstOrDefault
                If Not IsNothing(nutriment82) Then
                    If (produitEC.ProduitX.EstUnTypeMSFI()) Then
                        'Ms
                        feuille.Cells(index + 2, 9).Value = nutriment82.ValeurMS
                    Else
                        'Mb
                        feuille.Cells(index + 2, 9).Value = nutriment82.ValeurMB
                    End If
                Else
                    feuille.Cells(index + 2, 9).Value = "" 'pour eviter que les cellules précédentes ne soient pas effacées        
                End If

            End If
        Next

    End Sub
    ''' <summary>
    ''' Puts the production label in A1. Code_production picks the case, and phase, level or breed
    ''' codes refine some of them. A code that matches no case, or a breed missing from an inner
    ''' Select, leaves A1 as the template has it.
    ''' </summary>
    Private Sub RemplitProduction(ByVal feuille As Object)
        Select Case rationEnCours.Code_production
            Case 1
                If (rationEnCours.Code_phase = 1) Then
                    feuille.Cells(1, 1).Value = "VL début de tarissement"
                Else
                    feuille.Cells(1, 1).Value = "VL préparation vêlage"
                End If
            Case 2
                feuille.Cells(1, 1).Value = "VL début lact"
            Case 3
                feuille.Cells(1, 1).Value = "VL milieu lact / VL DAC Robot"
            Case 4
                feuille.Cells(1, 1).Value = "VL fin lact"
            Case 13
                ' Levels 22 and 23 win over breed. Exit Select leaves the outer Select, so the
                ' breed tests below are skipped.
                If (rationEnCours.Code_niveau = 22 OrElse rationEnCours.Code_niveau = 23) Then
                    feuille.Cells(1, 1).Value = "GE 3 - 6"
                    Exit Select
                End If
                If (rationEnCours.Code_race = 11) Then
                    If (rationEnCours.Code_niveau = 31) Then
                        feuille.Cells(1, 1).Value = "GElait +6 - vêl2ans"
                    Else
                        feuille.Cells(1, 1).Value = "GElait +6 - vêl3ans"
                    End If
                Else
                    If (rationEnCours.Code_niveau = 31) Then
                        feuille.Cells(1, 1).Value = "GEviande/ jersiaise + 6 - vêl2ans"
                    Else
                        feuille.Cells(1, 1).Value = "GEviande/ jersiaise + 6 - vêl3ans"
                    End If
                End If
            ' For example, Code_production 30 with Code_race 13 writes "VAgest charolais"; breeds
            ' other than 16 and 13 get "VAgest autre".
            Case 30
                If (rationEnCours.Code_race = 16) Then
                    feuille.Cells(1, 1).Value = "VAgest salers"
                Else
                    If (rationEnCours.Code_race = 13) Then
                        feuille.Cells(1, 1).Value = "VAgest charolais"
                    Else
                        feuille.Cells(1, 1).Value = "VAgest autre"
                    End If
                End If
            Case 31
                feuille.Cells(1, 1).Value = "VA lact"
            Case 20, 26
                Select Case rationEnCours.Code_race
                    Case 21
                        feuille.Cells(1, 1).Value = "JB + Repousses  blanc bleu"
                    Case 15
                        feuille.Cells(1, 1).Value = "JB + Repousses  blond"
                    Case 13
                        feuille.Cells(1, 1).Value = "JB + Repousses charolais"
                    Case 10
                        feuille.Cells(1, 1).Value = "JB + Repousses  limousin"
                    Case 8
                        feuille.Cells(1, 1).Value = "JB + Repousses  holstein"
                    Case 30
                        feuille.Cells(1, 1).Value = "JB + Repousses  croisés viande"
                    Case 9
                        feuille.Cells(1, 1).Value = "JB + Repousses  normand"
                    Case 16
                        feuille.Cells(1, 1).Value = "JB + Repousses  Salers/Aubrac"
                    Case 25
                        feuille.Cells(1, 1).Value = "JB + Repousses  Montbéliard"
                    Case 7
                        feuille.Cells(1, 1).Value = "JB + Repousses  Croisés Laitier"
                End Select
            Case 28, 24, 52, 22
                Select Case rationEnCours.Code_race
                    Case 21
                        feuille.Cells(1, 1).Value = "BE blanc bleu"
                    Case 15
                        feuille.Cells(1, 1).Value = "BE blond"
                    Case 13
                        feuille.Cells(1, 1).Value = "BE charolais"
                    Case 10
                        feuille.Cells(1, 1).Value = "BE limousin"
                    Case 8
                        feuille.Cells(1, 1).Value = "BE holstein"
                    Case 30
                        feuille.Cells(1, 1).Value = "BE croisé"
                    Case 7
                        feuille.Cells(1, 1).Value = "BE croisé"
                    Case 9
                        feuille.Cells(1, 1).Value = "BE normand"
                    Case 16
                        feuille.Cells(1, 1).Value = "BE Salers / Aubrac"
                End Select
            Case 9
                feuille.Cells(1, 1).Value = "BL tarie"
            Case 10
                feuille.Cells(1, 1).Value = "BL début de lactation"
            Case 12
                feuille.Cells(1, 1).Value = "BL milieu de lactation"
            Case 56
                feuille.Cells(1, 1).Value = "BL fin de lactation"
            Case 9
                feuille.Cells(1, 1).Value = "BL prépa mise bas"
            Case 40
                feuille.Cells(1, 1).Value = "BA gest"
            Case 41
                feuille.Cells(1, 1).Value = "BA lact"
            Case 6
                feuille.Cells(1, 1).Value = "CL début"
            Case 7
                feuille.Cells(1, 1).Value = "CL milieu"
            Case 8
                feuille.Cells(1, 1).Value = "CL fin"
            Case 53
                feuille.Cells(1, 1).Value = "CL lactation longue"
            Case 5
                feuille.Cells(1, 1).Value = "CL prépa mise bas"
            Case 55
                ' Level 52 and level 53 have their own labels, and any other level gets the
                ' gestating label. In every branch, race 28 gives the Alpine text and any other
                ' race the Saanen one.
                If (rationEnCours.Code_niveau = 52) Then
                    If (rationEnCours.Code_race = 28) Then
                        feuille.Cells(1, 1).Value = "Chevrette 2ème âge (4 mois) Alpine"
                    Else
                        feuille.Cells(1, 1).Value = "Chevrette 2ème âge (4 mois) Saanen"
                    End If
                Else
                    If (rationEnCours.Code_niveau = 53) Then
                        If (rationEnCours.Code_race = 28) Then
                            feuille.Cells(1, 1).Value = "Chevrette Repro(7 mois) Alpine"
                        Else
                            feuille.Cells(1, 1).Value = "Chevrette Repro(7 mois) Saanen"
                        End If
                    Else
                        If (rationEnCours.Code_race = 28) Then
                            feuille.Cells(1, 1).Value = "Chevrette Gestante(10 mois) Alpine"
                        Else
                            feuille.Cells(1, 1).Value = "Chevrette Gestante(10 mois) Saanen"
                        End If
                    End If
                End If
            Case 5
                feuille.Cells(1, 1).Value = "Agneaux engraissement"
        End Select
    End Sub
    ''' <summary>
    ''' Adds a new sheet named "Calcul" to the active workbook and writes one label/value row per
    ''' ration attribute, starting at row 1.
    ''' </summary>
    Private Sub PrintCalculParametres(ByVal excel)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim counter As Integer = 1
        Dim sheet = excel.ActiveWorkbook.Sheets.Add
        sheet.Name = "Calcul"

        AddInfo(sheet, "Eleveur", rationEnCours.EleveurX.Nom_exploitation, counter)
        AddInfo(sheet, "Atelier", rationEnCours.ProductionX.AtelierX.Nom, counter)
        AddInfo(sheet, "Production", rationEnCours.ProductionX.Nom, counter)
        AddInfo(sheet, "Race", rationEnCours.RaceX.Nom, counter)
        AddInfo(sheet, "Niveau", rationEnCours.NiveauX.Nom, counter)
        AddInfo(sheet, "Ideal System", rationEnCours.CorrectionViewModel.IdealSystem.Value, counter)
        AddInfo(sheet, "Dispertion elevee", rationEnCours.Dispersion_elevee.Value, counter)

    End Sub
    ''' <summary>
    ''' Writes the label in column 1 and the value in column 2 of row counter, then advances
    ''' counter. Because counter is ByRef, calls in a row stack downward: starting at 1, the first
    ''' pair lands on row 1 and counter becomes 2.
    ''' </summary>
    Private Sub AddInfo(feuille As Object, entete As String, valeur As String, ByRef counter As Integer)
        feuille.Cells(counter, 1).Value = entete
        feuille.Cells(counter, 2).Value = valeur
        counter = counter + 1
    End Sub
    ''' <summary>
    ''' The three lists share one counter, so each section continues directly below the one before
    ''' it on the "Critères" sheet.
    ''' </summary>
    Private Sub PrintCalculCriteres(ByVal excel)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim counter As Integer = 1
        Dim sheet = excel.ActiveWorkbook.Sheets.Add
        sheet.Name = "Critères"

        PrintListeCriteres(sheet, "Criteres production", rationEnCours.CriteresViewModel.ListeCalculCritere, counter)
        PrintListeCriteres(sheet, "Criteres éconimiques", rationEnCours.CriteresViewModel.ListeCalculCritereEconomique, counter)
        PrintListeCriteres(sheet, "Criteres élevage", rationEnCours.CriteresViewModel.ListeCalculCritereElevage, counter)

    End Sub
    ''' <summary>
    ''' An empty list writes nothing and leaves counter unchanged. Otherwise it writes a header row,
    ''' one row per criterion and a blank separator. For example, two criteria starting at row 1 use
    ''' rows 1 to 4 and leave counter at 5.
    ''' </summary>
    Private Sub PrintListeCriteres(ByVal feuille As Object, nom As String, list As IList, ByRef counter As Integer)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If list.Count > 0 Then
            AddInfo(feuille, nom, "", counter)

            For Each critere In list
                Dim _nom As String
                ' The name is picked by runtime type. An item that is neither of the first two
                ' types is read through CritereElevageX, resolved late-bound, so it must expose
                ' that member.
                If TypeOf critere Is CalculCritere Then
                    _nom = critere.CritereX.Nom
                Else

                    If TypeOf critere Is CalculCritereEconomique Then
                        _nom = critere.CritereEconomiqueX.Nom
                    Else
                        _nom = critere.CritereElevageX.Nom
                    End If
                End If
                AddInfo(feuille, _nom, critere.Valeur, counter)
            Next
            AddInfo(feuille, "", "", counter)

        End If
       
    End Sub
    ''' <summary>
    ''' Lines logged during RecalculeTout go onto a new "Ration" sheet. The sheet and starting row
    ''' are stored before the flag is raised, and the flag is lowered right after, so AddRationLigne
    ''' writes only inside that call.
    ''' </summary>
    Private Sub PrintRation(ByVal excel)
        Dim counter As Integer = 1
        Dim sheet = excel.ActiveWorkbook.Sheets.Add
        sheet.Name = "Ration"
        _feuilleEnCours = sheet
        _counterEnCours = counter
        _printEnCours = True
        rationEnCours.RecalculeTout()
        _printEnCours = False
    End Sub
    ''' <summary>
    ''' Appends textLog as a label-only row at the current Ration-sheet row and advances the shared
    ''' counter. Outside PrintRation's window it does nothing.
    ''' </summary>
    Public Sub AddRationLigne(textLog As String)

        If _printEnCours Then
            AddInfo(_feuilleEnCours, textLog, "", _counterEnCours)
        End If
    End Sub

End Class
