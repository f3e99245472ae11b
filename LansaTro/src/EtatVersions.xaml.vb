' Builds a grid of each technician's installed application version and last access date, then lets
' the user export the grid or pick technicians to warn by email. On load the page asks which
' technicians to include, fills listeTechniciens and starts a BackgroundWorker. WorkerDoWork
' builds one TableauEtatVersions per technician, fetches each connected technician's version file
' through ChargerEtat, and decides whether that row's email checkbox is enabled. Progress goes
' back to the UI thread; on completion RecupereNumeroOrdre ranks the rows by version before
' listeEtats is bound to dgEtats. The checkbox handlers show the email button only while a row is
' ticked, and BtnEmailClick hands the ticked rows to optEnvoieEmailTechniciens behind an overlay.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class EtatVersions

    #Region "Attributs"
    ''' <summary>
    ''' Filled by EtatVersionsLoaded before the worker starts, then only read by WorkerDoWork and by
    ''' the progress label, which uses its Count as the total.
    ''' </summary>
    Private listeTechniciens As New List(Of Technicien)

    ''' <summary>
    ''' Runs WorkerDoWork off the UI thread; its handlers are attached in EtatVersionsLoaded just
    ''' before RunWorkerAsync.
    ''' </summary>
    Private worker As New BackgroundWorker

    ''' <summary>
    ''' Receives one row per technician from WorkerDoWork and becomes the grid's ItemsSource once
    ''' the worker completes.
    ''' </summary>
    Private listeEtats As New List(Of TableauEtatVersions)
    #End Region

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitFermer()

        ' The export button is shown from the start, while the email button is hidden on load and
        ' only reappears once a row is ticked.
        ucBandeauButtons.btnExcel.Visibility = Windows.Visibility.Visible

    End Sub

#Region "Propriétés"

#End Region

#Region "Fonctions"

#Region "Chargement"
    ''' <summary>
    ''' Downloads the technician's version file into REP_TEMP and fills Version and Access from it,
    ''' leaving both untouched when no readable file is found. Three file names are tried in turn:
    ''' names without spaces with ".ver", raw names with "_net.ver", then names without spaces with
    ''' "_net.ver". The first download that succeeds decides NomFichier, and the later steps read
    ''' that file.
    ''' </summary>
    Public Shared Sub ChargerEtat(ByRef technicien As TableauEtatVersions, ByVal cheminURL As String)
        If cheminURL = "" Then
            Return
        End If

        Dim vNet As Boolean = False
        Dim chrLecture As String
        ' With Nom "LE GALL" and Prenom "Anne Marie" this gives "LEGALL~AnneMarie.ver".
        Dim NomFichier As String = Replace(technicien.Nom, " ", "") & "~" & Replace(technicien.Prenom, " ", "") & ".ver"
        ' A stale local copy is deleted before each download, so the later Dir checks only see a
        ' file this call actually fetched.
        If Dir(REP_TEMP & NomFichier) <> "" Then
            Kill(REP_TEMP & NomFichier)
        End If
        ' Files shorter than 16 bytes are not opened, so vNet stays False and no version is read
        ' from them.
        If LectureFichier("clients/versions", NomFichier, REP_TEMP, False) Then
            'Ok.
            If FileLen(REP_TEMP & NomFichier) >= 16 Then
                ' Only the first line is checked here; the marker "(.Net)" must appear in it for
                ' the file to be read again below.
                Using Flux As New StreamReader(REP_TEMP & NomFichier)
                    chrLecture = Flux.ReadLine
                    If chrLecture.Contains("(.Net)") Then
                        vNet = True
                    End If
                End Using
            End If
        Else
            ' This fallback keeps the spaces in the names, unlike the first and third attempts.
            NomFichier = technicien.Nom & "~" & technicien.Prenom & "_net.ver"
            If Dir(REP_TEMP & NomFichier) <> "" Then
                Kill(REP_TEMP & NomFichier)
            End If
            ' Same 16-byte minimum and "(.Net)" test as the first attempt, applied to the
            ' "_net.ver" file.
            If LectureFichier("clients/versions", NomFichier, REP_TEMP, True) Then
                'Eventuellement le fichier de la personne créé avec l'ancienne méthode!
                If FileLen(REP_TEMP & NomFichier) >= 16 Then
                    Using Flux As New StreamReader(REP_TEMP & NomFichier)
                        chrLecture = Flux.ReadLine
                        If chrLecture.Contains("(.Net)") Then
                            vNet = True
                        End If
                    End Using
                End If
            Else
                'Ancienne norme!
                NomFichier = Replace(technicien.Nom, " ", "") & "~" & Replace(technicien.Prenom, " ", "") & "_net.ver"
                ' Last attempt, tried only when both earlier downloads failed.
                If Dir(REP_TEMP & NomFichier) <> "" Then
                    Kill(REP_TEMP & NomFichier)
                End If
                If LectureFichier("clients/versions", NomFichier, REP_TEMP, True) Then
                    'Eventuellement le fichier de la personne créé avec l'ancienne méthode!
                    If FileLen(REP_TEMP & NomFichier) >= 16 Then
                        ' This file is accepted on looser rules than the other two, as described
                        ' on the next condition.
                        Using Flux As New StreamReader(REP_TEMP & NomFichier)
                            chrLecture = Flux.ReadLine
                            ' A first line starting with a digit is accepted at once; a line
                            ' merely containing ".Net" is accepted only when the DEVELOPPEUR flag
                            ' is set.
                            If IsNumeric(Left(chrLecture, 1)) Then
                                vNet = True
                            ElseIf chrLecture.Contains(".Net") And DEVELOPPEUR Then
                                vNet = True
                            End If
                        End Using
                    End If
                End If
            End If
        End If

        'Récupération des informations du fichier de version
        'ligne 1 : la version du programme
        '2 : la date du dernier accès par le technicien

        If vNet And Dir(REP_TEMP & NomFichier) <> "" Then
            ' Line one holds the version and line two the last access date; both are read from
            ' whichever file was kept above.
            Using Flux As New StreamReader(REP_TEMP & NomFichier)
                chrLecture = Flux.ReadLine
                ' The version is only taken when the line starts with a digit, so a marker-only
                ' first line leaves Version empty.
                If IsNumeric(Left(chrLecture, 1)) Then
                    If Not chrLecture.Contains(".Net") Then
                        ' Lines without ".Net" lose their last nine characters and lines with it
                        ' lose their last seven; the rest is kept as the version string that is
                        ' later split on dots.
                        technicien.Version = Left(chrLecture, Len(chrLecture) - 9)
                    Else
                        technicien.Version = Left(chrLecture, Len(chrLecture) - 7)
                    End If
                End If
                ' ReadLine returns Nothing on a one-line file, hence the check before IsDate.
                chrLecture = Flux.ReadLine
                If Not IsNothing(chrLecture) Then
                    ' Only the date part is kept, so a time of day on line two is dropped.
                    If IsDate(chrLecture) Then
                        technicien.Access = CDate(chrLecture).Date
                    End If
                End If
            End Using
        End If
        ' The downloaded copy is removed in every case, whether or not it was parsed.
        If Dir(REP_TEMP & NomFichier) <> "" Then
            Kill(REP_TEMP & NomFichier)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, so it only fills listeEtats and reports progress; the grid is
    ''' bound later on the UI thread.
    ''' </summary>
    Private Sub WorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Progress zero carries no text, so the label shows "0/total" and the technician name
        ' stays blank until the first row is done.
        worker.ReportProgress(0)

        ' Called here because the worker thread does not share the UI thread's culture settings.
        ChangerCultureInfo()

        'Vérification si URL accessible
        Dim cheminURL As String = ControleURLAccessibleLecture()
        ' When no URL is reachable no rows are built at all and the grid ends up bound to an empty
        ' list.
        If cheminURL <> "" Then
            'Liste des techniciens dans l'ordre alphabétique
            Dim numeroTechnicien As Integer = 0
            For Each technicien As Technicien In listeTechniciens
                numeroTechnicien += 1
                Dim etat As New TableauEtatVersions
                etat.Numero = numeroTechnicien
                etat.Code_technicien = technicien.Code_technicien
                etat.Nom = technicien.Nom
                etat.Prenom = technicien.Prenom
                ' The region shown is the first one returned for the technician; without any, the
                ' translated "INCONNU" is used.
                Dim listeRegions As List(Of RegionTechnicien) = TechnicienRepository.GetListeRegionsByTechnicien(CInt(etat.Code_technicien))
                If Not IsNothing(listeRegions) AndAlso Not IsNothing(listeRegions) AndAlso listeRegions.Count > 0 Then
                    etat.Region = listeRegions.FirstOrDefault.RegionX.Nom
                Else
                    etat.Region = Traduire("INCONNU", False, False, "")
                End If
                ' The version file is only fetched when this internet flag is true; other
                ' technicians keep an empty version and no access date.
                etat.Connecte = technicien.Connecte_internet.Value.ToString()
                If etat.Connecte Then
                    ChargerEtat(etat, cheminURL)
                End If

                ' IsEnabled drives whether the row's email checkbox can be ticked, which
                ' ClickCheckedAll also respects.
                If technicien.Email <> "" Then
                    'SI L'ADRESSE EMAIL EXISTE, ON VERIFIE LA VERSION INSTALLEE
                    Dim valid As Boolean = False
                    ' A technician with a known email but no version found is always enabled for a
                    ' warning.
                    If IsNothing(etat.Version) OrElse etat.Version = "" Then
                        'SI AUCUNE VERSION TROUVEE, ON ENTRE LES PETS
                        valid = True
                    Else
                        'SINON ON VERIFIE SI LA VERSION INSTALLE EST SUPERIEURE A LA VERSION COURANTE (FORCEMENT INFERIEURE CVF REPERTOIRE DISTANT)
                        Dim tbVersionParts() As String = RenvoieVersionApplication().Split(New Char() {"."})
                        Dim estValide As Boolean = False
                        ' Both version strings must have at least four dot-separated numeric
                        ' parts, or Integer.Parse throws inside the worker.
                        Dim tbVersionTechnicienParts() As String = etat.Version.Split(New Char() {"."})
                        For index As Integer = 0 To 3
                            If Integer.Parse(tbVersionParts(index)) > Integer.Parse(tbVersionTechnicienParts(index)) Then
                                valid = True
                                Exit For
                            End If
                        Next
                    End If
                    If valid Then
                        'SI LA VERSION EST OK, ON PEUT ENVOYER UN EMAIL
                        etat.IsEnabled = True
                    Else
                        'SINON PAS ENCORE, RAS PAS DE MAIL
                        etat.IsEnabled = False
                    End If
                Else
                    'SI PAS D'ADRESSE EMAIL, ON DESACTIVE LA CHECKBOX
                    etat.IsEnabled = False
                End If

                etat.Email = technicien.Email
                etat.Ok = False
                listeEtats.Add(etat)

                ' The percentage argument is the 1-based row count, not a percentage, matching the
                ' progress bar's Maximum of listeTechniciens.Count.
                worker.ReportProgress(numeroTechnicien, Traduire("Récupération ", False, False, "") & technicien.NomPrenom)
            Next
        End If


    End Sub

    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Runs on the UI thread, so the controls can be updated directly; the value is the row
        ' count sent by ReportProgress.
        pbMAJ.Value = e.ProgressPercentage
        ' With 12 technicians and the fifth processed, the label reads "5/12".
        lblProgress.Text = pbMAJ.Value & "/" & listeTechniciens.Count
        If Not IsNothing(e.UserState) Then
            lblTechnicien.Text = e.UserState.ToString()
        End If
    End Sub

    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' RecupereNumeroOrdre must run before the list is bound so that each row already carries
        ' its NumeroOrdre when the grid reads it.
        grdChargement.Visibility = Windows.Visibility.Hidden
        RecupereNumeroOrdre(listeEtats)
        dgEtats.ItemsSource = listeEtats

    End Sub

    Private Sub RecupereNumeroOrdre(ByVal tableauEtatVersions As List(Of TableauEtatVersions))
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim numeroOrdre As Integer = 0
        Dim nbrMinor As Integer = 0
        Dim nbrMajor As Integer = 0
        Dim nbrBuild As Integer = 0
        Dim nbrRevision As Integer = 0
        ' First pass: splits each version with Val (non-numeric parts give 0), stores the parts in
        ' VersionDetaillee and tracks the highest value seen for each part, which bounds the loops
        ' below.
        For Each customer As TableauEtatVersions In tableauEtatVersions
            customer.VersionDetaillee = New VersionApplicationDetaille()
            If Not IsNothing(customer.Version) Then
                Dim tbParts() As String = customer.Version.Split(New Char() {"."})
                If tbParts.Count > 0 Then
                    customer.VersionDetaillee.Major = Val(tbParts(0))
                    If customer.VersionDetaillee.Major > nbrMajor Then
                        nbrMajor = customer.VersionDetaillee.Major
                    End If
                End If
                If tbParts.Count > 1 Then
                    customer.VersionDetaillee.Minor = Val(tbParts(1))
                    If customer.VersionDetaillee.Minor > nbrMinor Then
                        nbrMinor = customer.VersionDetaillee.Minor
                    End If
                End If
                If tbParts.Count > 2 Then
                    customer.VersionDetaillee.Build = Val(tbParts(2))
                    If customer.VersionDetaillee.Build > nbrBuild Then
                        nbrBuild = customer.VersionDetaillee.Build
                    End If
                End If
                If tbParts.Count > 3 Then
                    customer.VersionDetaillee.Revision = Val(tbParts(3))
                    If customer.VersionDetaillee.Revision > nbrRevision Then
                        nbrRevision = customer.VersionDetaillee.Revision
                    End If
                End If
            End If
            ' Rows without a version are numbered during this first pass, so they always take the
            ' lowest numbers.
            If IsNothing(customer.Version) OrElse customer.Version = "" Then
                customer.NumeroOrdre = numeroOrdre
                numeroOrdre += 1
            End If
        Next
        ' Every combination from 0 to the highest value of each part is visited in ascending
        ' order, so the numbering follows the version order without comparing strings.
        For cpMajor As Integer = 0 To nbrMajor
            For cpMinor As Integer = 0 To nbrMinor
                For cpBuild As Integer = 0 To nbrBuild
                    For cpRevision As Integer = 0 To nbrRevision
                        ' Rows with an empty version are excluded here, since they were already
                        ' numbered above.
                        Dim listView = From source In tableauEtatVersions Where Not String.IsNullOrEmpty(source.Version) And source.VersionDetaillee.Major = cpMajor And source.VersionDetaillee.Minor = cpMinor And source.VersionDetaillee.Build = cpBuild And source.VersionDetaillee.Revision = cpRevision Select source Order By source.Nom
                        Dim listTableauEtatVersions As List(Of TableauEtatVersions) = listView.ToList()
                        For Each element As TableauEtatVersions In listTableauEtatVersions
                            element.NumeroOrdre = numeroOrdre
                            numeroOrdre += 1
                        Next
                    Next
                Next
            Next
        Next
    End Sub

    Private Sub DgEtatsLoadingRow(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridRowEventArgs) Handles dgEtats.LoadingRow
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Row headers show a 1-based position in the grid.
        e.Row.Header = (e.Row.GetIndex + 1).ToString()
    End Sub

    Private Sub DgEtatsMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgEtats.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(dgEtats.SelectedItem) Then
            Return
        End If
        ' The click counts only when its target's visual parent is a ContentPresenter, which is
        ' what wraps a cell's content, so double-clicks elsewhere in the grid open nothing.
        Dim originalSource As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)
        If TypeOf originalSource Is ContentPresenter Then
            'Changement de page!
            Dim param As New Param_Technicien
            ' The technician is loaded again from its code so the settings page works on the full
            ' Technicien object and not on the grid row.
            Dim technicien As Technicien = TechnicienModel.GetElementByCode(CInt(CType(dgEtats.SelectedItem, TableauEtatVersions).Code_technicien))
            param.Init(Me, technicien)

            Dim wndParam As New WindowVide
            ' Shown modally and owned by the main window, so this page waits until the settings
            ' window is closed.
            wndParam.Owner = MyMainWindow
            wndParam.Content = param
            wndParam.ShowDialog()

        End If
    End Sub

    Private Sub BtnExcelClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnExcelClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        Dim chrLigne As String = ""
        Try
            ' Writes a tab-separated text file to REP_TEMP and overwrites any earlier export with
            ' the same name.
            Using Flux As New StreamWriter(REP_TEMP & "Techniciens.txt")
                ' The header starts with "Code" and then adds every grid header except the
                ' checkbox column, while each data row writes six fixed fields, so the two only
                ' stay aligned while the grid keeps those columns in that order.
                chrLigne = Traduire("Code", False, False, "")
                For Each column As DataGridColumn In dgEtats.Columns
                    If Not column.Equals(colChk) Then
                        If chrLigne <> "" Then
                            chrLigne = chrLigne & vbTab & column.Header
                        Else
                            chrLigne = column.Header
                        End If
                    End If
                Next

                Flux.WriteLine(chrLigne)
                ' Reads from ItemsSource, so rows are exported in list order, not in any sort
                ' applied on screen.
                For Each technicien As TableauEtatVersions In dgEtats.ItemsSource
                    chrLigne = technicien.Numero.ToString() & vbTab & technicien.Nom & vbTab & technicien.Prenom & vbTab & technicien.Region & vbTab & technicien.Version & vbTab & technicien.Access
                    Flux.WriteLine(chrLigne)
                Next
            End Using
            ' The wait cursor is reset on both the success and the error path.
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(Traduire("Le fichier a été extrait !", False, False, "") & " (" & REP_TEMP & "Techniciens.txt)", MsgBoxStyle.OkOnly, Nothing)
        Catch ex As Exception
            Mouse.OverrideCursor = Cursors.Arrow
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub DgEtatsSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgEtats.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Mirrors the grid selection into each row's EstSelectionne: all rows are cleared first,
        ' then every currently selected row is set.
        If Not IsNothing(dgEtats.ItemsSource) Then
            For Each tableau As TableauEtatVersions In dgEtats.ItemsSource
                tableau.EstSelectionne = False
            Next
            If Not IsNothing(dgEtats.SelectedItem) Then
                For Each tableau In dgEtats.SelectedItems
                    CType(tableau, TableauEtatVersions).EstSelectionne = True
                Next
            End If

        End If
    End Sub

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Hosted in a window, the page closes that window; otherwise it navigates its own frame to
        ' the empty page.
        If Not IsNothing(Parent) Then
            Dim wndParent As Window = Parent
            wndParent.Close()
        Else
            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub

    Private Sub EtatVersionsLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ucBandeauButtons.btnEmail.Visibility = Windows.Visibility.Hidden

        TraduireForm(Me)

        ' Returns after the translation but before any prompt or loading, so no data is fetched in
        ' this mode.
        If ParcourirProjet Then
            Return
        End If

        grdChargement.Visibility = Windows.Visibility.Visible
        lblProgress.Text = ""
        lblTechnicien.Text = ""
        pbMAJ.Value = 0.0

        ' Yes limits the list to technicians currently active, No loads all of them, and Cancel
        ' closes the page without loading.
        Dim reponse As Integer = MsgBox(Traduire("Voulez-vous ne connaître l'état des versions que pour les techniciens en cours ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)

        Dim estAvecControleLigne As Boolean
        If reponse = MsgBoxResult.Yes Then
            estAvecControleLigne = True
        ElseIf reponse = MsgBoxResult.Cancel Then
            ' The close handler is called directly so that Cancel behaves the same as the close
            ' button.
            BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
            Return
        Else
            estAvecControleLigne = False
        End If

        'BARRE DE PROGRESSION
        If EST_RESPONSABLE_REGION And Not (DEVELOPPEUR Or ADMINISTRATEUR) Then
            ' Region managers who are neither developer nor administrator only see technicians of
            ' their own region; the first argument is the inverse of the Yes answer.
            listeTechniciens = TechnicienModel.GetListeElementsByRegion(Not estAvecControleLigne, CODE_REGION_BASE)
        Else
            listeTechniciens = TechnicienModel.GetListeElements(Not estAvecControleLigne, Nothing)
        End If

        With pbMAJ
            .Minimum = 0
            ' The bar's Maximum equals the technician count, matching the 1-based counts sent by
            ' WorkerDoWork.
            .Maximum = listeTechniciens.Count
            .Value = 0
        End With

        ' Without this flag ReportProgress would throw inside WorkerDoWork.
        worker.WorkerReportsProgress = True
        AddHandler worker.DoWork, AddressOf WorkerDoWork
        AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
        AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted

        ' Starts the background load; EtatVersionsLoaded returns at once and the grid is filled in
        ' WorkerRunWorkerCompleted.
        worker.RunWorkerAsync()
    End Sub

    Private Sub ClickChkProduit(sender As Object, e As System.Windows.RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Un technicien a été sélectionné pour ou contre l'envoi d'email d'avertissement de MAJ :
        Dim estCheck As Boolean = sender.IsChecked
        ' Marks the selected row as ticked or not, then shows the email button while at least one
        ' row in the whole list is ticked.
        Dim estMailAEnvoyer As Boolean = False
        ' The Ok flag is set on the selected item through late binding, so this relies on the
        ' clicked checkbox's row being the selected one.
        If Not IsNothing(dgEtats.SelectedItem) Then
            If estCheck Then
                dgEtats.SelectedItem.Ok = True
            Else
                dgEtats.SelectedItem.Ok = False
            End If
        End If

        'Vérification via un tableau s'il y a au moins un email à envoyer
        For Each tableau As TableauEtatVersions In dgEtats.ItemsSource
            ' The scan stops at the first ticked row, since one is enough to show the button.
            If tableau.Ok Then
                estMailAEnvoyer = True
                Exit For
            End If
        Next

        'Apparition ou Disparition du Bouton Email
        If estMailAEnvoyer Then
            'On active le bouton Email.
            ucBandeauButtons.btnEmail.Visibility = Windows.Visibility.Visible
        Else
            ucBandeauButtons.btnEmail.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub ClickCheckedAll(sender As Object, e As System.Windows.RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Un technicien a été sélectionné pour ou contre l'envoi d'email d'avertissement de MAJ :
        Dim listeEtats As List(Of TableauEtatVersions) = dgEtats.ItemsSource
        Dim estCheck As Boolean = sender.IsChecked
        If IsNothing(listeEtats) Then
            Return
        End If
        For Each element As TableauEtatVersions In listeEtats
            ' Only rows whose checkbox is enabled follow the header box; disabled rows keep their
            ' Ok value.
            If element.IsEnabled Then
                element.Ok = estCheck
            End If
            element.EstSelectionne = False
        Next

        ' Clearing and resetting ItemsSource makes the grid rebuild its rows so that the new Ok
        ' values appear on screen.
        dgEtats.ItemsSource = Nothing
        dgEtats.ItemsSource = listeEtats

        'Apparition ou Disparition du Bouton Email
        If estCheck Then
            'On active le bouton Email.
            ucBandeauButtons.btnEmail.Visibility = Windows.Visibility.Visible
        Else
            ucBandeauButtons.btnEmail.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub BtnEmailClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEmailClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'On envoi le message à qui de droit :
        If MsgBox(Traduire("Voulez-vous envoyer un email d'avertissement aux techniciens sélectionnés ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
            ' Answering No leaves the ticks and the overlay as they are.
            Return
        End If

        Dim titreEmail As String
        Dim msgEmail As String

        ' The running application's version is put into the message body, which is built from
        ' translated sentences and fixed contact lines.
        Dim vVersion As String = RenvoieVersionApplication()

        titreEmail = Traduire("Soupçon de problème de mise à jour de version SANDIFEED", False, False, "")

        msgEmail = Traduire("Il semble que le SANDIFEED installé sur votre poste ne fait pas ses mises à jour automatiques ou bien qu’il y ait un problème de connexion. ", False, False, "") & Environment.NewLine & Environment.NewLine
        msgEmail = msgEmail & Traduire("La version actuelle est la ", False, False, "") & vVersion & Environment.NewLine & Environment.NewLine
        msgEmail = msgEmail & Traduire("Serait-il possible de me rappeler lorsque vous serez connecté à Internet. ", False, False, "") & Traduire("Je pourrais ainsi prendre la main sur votre poste (par TeamViewer) et corriger ce problème.", False, False, "")
        msgEmail = msgEmail & Environment.NewLine & Environment.NewLine & Traduire("Merci", False, False, "") & Environment.NewLine & Environment.NewLine & "Jean DUPONT" _
            & Environment.NewLine & Traduire("Port", False, False, "") & " : " & "06 00 00 00 01" _
            & Environment.NewLine & Traduire("Fixe", False, False, "") & " : " & "02 00 00 00 02"

        ' Only rows ticked with Ok are passed on as recipients.
        Dim tableauTechnicien As New List(Of TableauEtatVersions)
        Mouse.OverrideCursor = Cursors.Wait
        For Each tableau As TableauEtatVersions In dgEtats.ItemsSource
            If tableau.Ok Then
                tableauTechnicien.Add(tableau)
            End If
        Next
        ' The sending panel receives subject, body and recipients; sending happens there, and it
        ' reports back through its Valider or Fermer events.
        optEnvoieEmailTechniciens.Init(titreEmail, msgEmail, tableauTechnicien)

        'Disparition des autres interfaces
        UnenabledBorder.Visibility = Windows.Visibility.Visible
        ' The overlay set just above stays visible and blocks the rest of the page until the panel
        ' raises Valider or Fermer.
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    Private Sub optEnvoieEmailTechniciens_Valider(sender As System.Object, e As System.EventArgs) Handles optEnvoieEmailTechniciens.Valider
        ' Removes the overlay once the panel reports completion; the ticks stay in place.
        UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    Private Sub optEnvoieEmailTechniciens_Fermer(sender As System.Object, e As System.EventArgs) Handles optEnvoieEmailTechniciens.Fermer
        ' Closing the panel clears the overlay exactly as Valider does.
        UnenabledBorder.Visibility = Windows.Visibility.Hidden
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
#End Region

#End Region

End Class
