' Charts milk-recording parameters for one recording type and one breeder over a date range, and
' prints them. Init stores the type, breeder, parent and list of graphs to show, sets the colours
' and banner from the type code, hides unlisted graphs, then calls RemplirDonnees. RemplirDonnees
' runs one query per parameter code (13, 14, 15, 16, 17 and 27) and feeds parallel date and value
' lists to four graph controls. The OK button redraws for a new range. The print button sends the
' actual span of the matching recordings to ImpressionEpuisette. Init must run before OK or print,
' because both read TypeEpuisetteEnCours, which only Init sets.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Navigation
Public Class ResultatsEpuisettes


    Dim EcranEnCours As EtatEcran
    Dim EpuisetteEnCours As Epuisette
    Dim EpuisetteSource As Epuisette
    Dim ParentPage As Param_Eleveur
    Private WithEvents navigation As NavigationService
    Dim TypeEpuisetteEnCours As TypeEpuisette
    Dim EleveurEnCours As Eleveur
    ''' <summary>
    ''' Holds the numbers 1 to 4 of the graphs to show. Init hides any graph not in it, and the same
    ''' list is passed to the printout.
    ''' </summary>
    Dim listeGraphes As List(Of Integer)
    ''' <summary>
    ''' Set in the Loaded handler from Parent, so it stays Nothing until the control is placed in a
    ''' window.
    ''' </summary>
    Private WithEvents win As Window

    Sub New()

        InitializeComponent()

        ' Traduit les objets de la fenetre.
        Call GestionApplication.TraduireForm(Me)

        ' Initialisation du bandeau de boutons
        ucBandeauButtons.InitFermer()
        ucBandeauButtons.AfficherBtnImprimer()


        EpuisetteEnCours = New Epuisette

        'Dates par défaut: Année en cours
        txtDateFin.Text = DateTime.Now.ToShortDateString
        ' The default range runs from one year before today up to today. Init's call to
        ' RemplirDonnees converts these texts with CDate, so they must hold valid dates before
        ' Init runs.
        txtDateDebut.Text = DateTime.Now.AddYears(-1).ToShortDateString

    End Sub


    ' Initialise l'écran avec les données
    Public Sub Init(newTypeEpuisette As TypeEpuisette, newEleveur As Eleveur, parent As Object, newListeGraphes As List(Of Integer))

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        TypeEpuisetteEnCours = newTypeEpuisette
        EleveurEnCours = newEleveur
        ParentPage = parent
        listeGraphes = newListeGraphes


        ' Type codes other than 2, 3 and 4 fall through, keeping the default brushes and banner
        ' image.
        Select Case TypeEpuisetteEnCours.Code_type_epuisette
            Case 2
                ' This changes the Color of the brush instance found under "MainColor", so every
                ' element that uses that same brush picks up the new colour.
                DirectCast(Me.FindResource("MainColor"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorChevreItineraires"), SolidColorBrush).Color
                DirectCast(Me.FindResource("BackgroundFonce"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("BackgroundChevreItinerairesFonce"), SolidColorBrush).Color
                imgBandeau.Source = LoadImageFromFile(REP_APPLI & "/Images/Logos/CL.jpg")

            Case 3
                DirectCast(Me.FindResource("MainColor"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorVacheItineraires"), SolidColorBrush).Color
                DirectCast(Me.FindResource("BackgroundFonce"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("BackgroundVacheItinerairesFonce"), SolidColorBrush).Color
                imgBandeau.Source = LoadImageFromFile(REP_APPLI & "/Images/Logos/VL.png")

            Case 4
                DirectCast(Me.FindResource("MainColor"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorBrebisItineraires"), SolidColorBrush).Color
                DirectCast(Me.FindResource("BackgroundFonce"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("BackgroundBrebisItinerairesFonce"), SolidColorBrush).Color
                imgBandeau.Source = LoadImageFromFile(REP_APPLI & "/Images/Logos/BL.jpg")

        End Select

        ' prise en compte des objets marque
        Dim path As String = GestionInterfaces.ApplicationJalveLio.GetLogoPath
        imgCynobex.Source = LoadImageFromFile(path)
        path = GestionInterfaces.ApplicationJalveLio.GetIdealSystem
        imgIdeal.Source = LoadImageFromFile(path)

        ' Every value other than "CYNOBEX" shows the coloured square.
        Select Case LOGO_SOCIETE
            Case "CYNOBEX"
                imgCarreSyvatro.Visibility = Visibility.Collapsed

            Case Else
                imgCarreSyvatro.Visibility = Visibility.Visible

        End Select


        ' Hidden rather than Collapsed keeps the space reserved for the graph, so the layout of
        ' the other graphs does not shift.
        If Not listeGraphes.Contains(1) Then
            graphe1.Visibility = Visibility.Hidden
        End If

        If Not listeGraphes.Contains(2) Then
            graphe2.Visibility = Visibility.Hidden
        End If

        If Not listeGraphes.Contains(3) Then
            graphe3.Visibility = Visibility.Hidden
        End If

        If Not listeGraphes.Contains(4) Then
            graphe4.Visibility = Visibility.Hidden
        End If


        ' All four graphs are filled whatever listeGraphes holds; the hidden ones are drawn but
        ' not seen.
        RemplirDonnees()

    End Sub


    ' Bouton Ok
    Private Sub BtnOKClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' If either field is not a date, nothing happens and no message is shown.
        If (IsDate(txtDateDebut.Text)) And (IsDate(txtDateFin.Text)) Then
            ' The comparison is strict: a range whose start and end are the same day shows the
            ' message instead of redrawing.
            If CDate(txtDateFin.Text) > CDate(txtDateDebut.Text) Then
                RemplirDonnees()
            Else
                MsgBox(Traduire("La date de fin est antérieure à la date de début "))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Redraws every graph from the database for the current type and the typed dates. Each query
    ''' joins ParametreEpuisette to Epuisette on recording code, user and region, keeps only one
    ''' parameter code, keeps the base technician and region, includes both end dates, and orders
    ''' the rows by recording date.
    ''' </summary>
    Private Sub RemplirDonnees()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'Graphe stade de lactation
        '-------------------------
        Dim laListe = (From pe In db.ParametreEpuisette, e In db.Epuisette
                      Where e.Code_type_epuisette = TypeEpuisetteEnCours.Code_type_epuisette _
                      And e.Date_releve >= CDate(txtDateDebut.Text) _
                      And e.Date_releve <= CDate(txtDateFin.Text) _
                      And pe.Code_parametre = 13 _
                      And e.Code_user = CODE_TECHNICIEN_BASE _
                      And e.Code_region_user = CODE_REGION_BASE _
                      And e.Code_epuisette = pe.Code_epuisette _
                      And e.Code_user = pe.Code_user _
                      And e.Code_region_user = pe.Code_region_user
                      Select pe.Valeur, e.Date_releve
                      Order By Date_releve).ToList


        ' The second series has no dates of its own. Its values are matched to ListeDate by index,
        ' so the two curves line up only when every recording in the range has both parameter 13
        ' and parameter 14.
        Dim LaListe2 = (From pe In db.ParametreEpuisette, e In db.Epuisette
                      Where e.Code_type_epuisette = TypeEpuisetteEnCours.Code_type_epuisette _
                      And e.Date_releve >= CDate(txtDateDebut.Text) _
                      And e.Date_releve <= CDate(txtDateFin.Text) _
                      And pe.Code_parametre = 14 _
                      And e.Code_user = CODE_TECHNICIEN_BASE _
                      And e.Code_region_user = CODE_REGION_BASE _
                      And e.Code_epuisette = pe.Code_epuisette _
                      And e.Code_user = pe.Code_user _
                     And e.Code_region_user = pe.Code_region_user
                      Select pe.Valeur, e.Date_releve
                      Order By Date_releve).ToList

        ' Zone de date (abscisse)
        Dim ListeDate As New List(Of Date)
        ' The values are converted to Single because the graph methods take lists of Single.
        Dim ListeValeurs As New List(Of Single)
        Dim ListeValeurs2 As New List(Of Single)

        For Each Ep In laListe
            ListeDate.Add(Ep.Date_releve)
            ListeValeurs.Add(CSng(Ep.Valeur))
        Next

        For Each Ep In laListe2
            ListeValeurs2.Add(CSng(Ep.Valeur))
        Next

        ' Types 2 and 3 use the lactation-stage variant of the graph. Every other type, 4
        ' included, uses the generic method with a False flag.
        If TypeEpuisetteEnCours.Code_type_epuisette = 2 Or TypeEpuisetteEnCours.Code_type_epuisette = 3 Then
            graphe1.RafraichitGrapheEpuisetteStadeLactation(ListeDate, ListeValeurs, Traduire("Stade de lactation") & Traduire(" (mois)"), ListeValeurs2, Traduire("Lait brut") & Traduire(" (kg/j)"))
        Else
            graphe1.RafraichitGrapheEpuisette(ListeDate, ListeValeurs, Traduire("Stade de lactation") & Traduire(" (mois)"), ListeValeurs2, Traduire("Lait brut") & Traduire(" (kg/j)"), False)
        End If


        'Graphe 2
        '--------
        Dim laListe3 = (From pe In db.ParametreEpuisette, e In db.Epuisette
                      Where e.Code_type_epuisette = TypeEpuisetteEnCours.Code_type_epuisette _
                      And e.Date_releve >= CDate(txtDateDebut.Text) _
                      And e.Date_releve <= CDate(txtDateFin.Text) _
                      And pe.Code_parametre = 15 _
                      And e.Code_user = CODE_TECHNICIEN_BASE _
                      And e.Code_region_user = CODE_REGION_BASE _
                      And e.Code_epuisette = pe.Code_epuisette _
                      And e.Code_user = pe.Code_user _
                      And e.Code_region_user = pe.Code_region_user
                      Select pe.Valeur, e.Date_releve
                      Order By Date_releve).ToList


        ' Parameter 16 forms the second curve of graph 2 and pairs with parameter 15 by position,
        ' in the same way as 14 with 13.
        Dim laListe4 = (From pe In db.ParametreEpuisette, e In db.Epuisette
                      Where e.Code_type_epuisette = TypeEpuisetteEnCours.Code_type_epuisette _
                      And e.Date_releve >= CDate(txtDateDebut.Text) _
                      And e.Date_releve <= CDate(txtDateFin.Text) _
                      And pe.Code_parametre = 16 _
                      And e.Code_user = CODE_TECHNICIEN_BASE _
                      And e.Code_region_user = CODE_REGION_BASE _
                      And e.Code_epuisette = pe.Code_epuisette _
                      And e.Code_user = pe.Code_user _
                      And e.Code_region_user = pe.Code_region_user
                      Select pe.Valeur, e.Date_releve
                      Order By Date_releve).ToList

        ' Zone de date (abscisse)
        ListeDate = New List(Of Date)
        ' New lists are created instead of clearing the old ones, so the lists already passed to
        ' graphe1 are left unchanged.
        ListeValeurs = New List(Of Single)
        ListeValeurs2 = New List(Of Single)

        For Each Ep In laListe3
            ListeDate.Add(Ep.Date_releve)
            ListeValeurs.Add(CSng(Ep.Valeur))

        Next

        For Each Ep In laListe4
            ListeValeurs2.Add(CSng(Ep.Valeur))
        Next

        graphe2.RafraichitGrapheEpuisette(ListeDate, ListeValeurs, Traduire("Taux Butyreux") & Traduire(" (g/kg)"), ListeValeurs2, Traduire("Taux protéique") & Traduire(" (g/kg)"), False)


        'Graphe 3
        '--------

        Dim laListe5 = (From pe In db.ParametreEpuisette, e In db.Epuisette
                      Where e.Code_type_epuisette = TypeEpuisetteEnCours.Code_type_epuisette _
                      And e.Date_releve >= CDate(txtDateDebut.Text) _
                      And e.Date_releve <= CDate(txtDateFin.Text) _
                      And pe.Code_parametre = 17 _
                      And e.Code_user = CODE_TECHNICIEN_BASE _
                      And e.Code_region_user = CODE_REGION_BASE _
                      And e.Code_epuisette = pe.Code_epuisette _
                      And e.Code_user = pe.Code_user _
                      And e.Code_region_user = pe.Code_region_user
                      Select pe.Valeur, e.Date_releve
                      Order By Date_releve).ToList


        ' Zone de date (abscisse) 
        ListeDate = New List(Of Date)
        ListeValeurs = New List(Of Single)

        For Each Ep In laListe5
            ListeDate.Add(Ep.Date_releve)
            ListeValeurs.Add(CSng(Ep.Valeur))
        Next

        ' Graph 3 shows a single series: the second list is Nothing and its label is empty.
        graphe3.RafraichitGrapheEpuisette(ListeDate, ListeValeurs, Traduire("Celulles somatiques") & Traduire(" (x1000/mL)"), Nothing, "", False)

        ' Cellules somatiques


        'Graphe 4
        '--------

        Dim laListe6 = (From pe In db.ParametreEpuisette, e In db.Epuisette
                      Where e.Code_type_epuisette = TypeEpuisetteEnCours.Code_type_epuisette _
                      And e.Date_releve >= CDate(txtDateDebut.Text) _
                      And e.Date_releve <= CDate(txtDateFin.Text) _
                      And pe.Code_parametre = 27 _
                      And e.Code_user = CODE_TECHNICIEN_BASE _
                      And e.Code_region_user = CODE_REGION_BASE _
                      And e.Code_epuisette = pe.Code_epuisette _
                      And e.Code_user = pe.Code_user _
                      And e.Code_region_user = pe.Code_region_user
                      Select pe.Valeur, e.Date_releve
                      Order By Date_releve).ToList


        ' Zone de date (abscisse)
        ListeDate = New List(Of Date)
        ListeValeurs = New List(Of Single)

        ' The dates come only from parameter 27's rows, so graph 4's date axis can differ from
        ' those of the other graphs.
        For Each Ep In laListe6
            ListeDate.Add(Ep.Date_releve)
            ListeValeurs.Add(CSng(Ep.Valeur))
        Next

        ' Only type 3 passes True as the last argument. All other types pass False, as graphs 1 to
        ' 3 do.
        If TypeEpuisetteEnCours.Code_type_epuisette = 3 Then
            graphe4.RafraichitGrapheEpuisette(ListeDate, ListeValeurs, Traduire("Efficacité alimentaire") & Traduire(" (lait corrigé/kg MSI)"), Nothing, "", True)
        Else
            graphe4.RafraichitGrapheEpuisette(ListeDate, ListeValeurs, Traduire("Efficacité alimentaire") & Traduire(" (lait corrigé/kg MSI)"), Nothing, "", False)
        End If

    End Sub


    ' Ferme la fenetre
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The conversion needs the control to be the direct content of a Window. With any other
        ' parent, the cast or the Close call fails.
        Dim win As Window = Me.Parent
        win.Close()

    End Sub

    ' Action sur le chargement de la fenetre
    Private Sub ResultatsEpuisettesLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The parent Window is captured once, when the control is first loaded.
        win = Me.Parent

    End Sub

    Private Sub BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Unlike the OK button, this check does not require the end date to fall after the start
        ' date. An invalid date exits with no message.
        If Not (IsDate(txtDateDebut.Text) And IsDate(txtDateFin.Text)) Then Exit Sub

        ' One query covers all six parameter codes and returns only the recording dates. A
        ' recording with several parameters appears several times, which does not change the
        ' earliest or latest date.
        Dim laDate = (From pe In db.ParametreEpuisette, ep In db.Epuisette
                      Where ep.Code_type_epuisette = TypeEpuisetteEnCours.Code_type_epuisette _
                      And ep.Date_releve >= CDate(txtDateDebut.Text) _
                      And ep.Date_releve <= CDate(txtDateFin.Text) _
                      And {13, 14, 15, 16, 17, 27}.Contains(pe.Code_parametre) _
                      And ep.Code_user = CODE_TECHNICIEN_BASE _
                      And ep.Code_region_user = CODE_REGION_BASE _
                      And ep.Code_epuisette = pe.Code_epuisette _
                      And ep.Code_user = pe.Code_user _
                      And ep.Code_region_user = pe.Code_region_user
                      Select Date_releve = ep.Date_releve).OrderBy(Function(Date_releve) Date_releve).ToList

        Dim dd As DateTime
        Dim df As DateTime
        ' The loop keeps the earliest and latest dates. For example, dates 05/02, 10/01 and 20/03
        ' give dd = 10/01 and df = 20/03. The printout therefore spans the recordings actually
        ' found, which may be narrower than the typed range.
        If Not IsNothing(laDate) AndAlso laDate.Count > 0 Then
            dd = laDate.Item(0)
            df = laDate.Item(0)
            For Each dtTemp As Date In laDate
                If dd > dtTemp Then dd = dtTemp
                If df < dtTemp Then df = dtTemp
            Next
        Else
            ' This runs when no recording falls in the range. The text is converted implicitly, so
            ' both fields must hold valid dates. As with the OK button, they are checked at the
            ' start of this handler.
            dd = txtDateDebut.Text
            df = txtDateFin.Text
        End If

        Dim CeCompteRendu As ImpressionEpuisette

        ' A new report object is built for each print, and all its settings are applied before
        ' Imprimer is called.
        CeCompteRendu = New ImpressionEpuisette
        CeCompteRendu.SetDateDebut(dd)
        CeCompteRendu.SetDateFin(df)
        CeCompteRendu.SetTypeEpuisette(TypeEpuisetteEnCours)
        CeCompteRendu.SetEleveur(EleveurEnCours)
        ' The printout receives the same graph list used to hide graphs on screen.
        CeCompteRendu.SetListeGraphes(listeGraphes)
        CeCompteRendu.Imprimer("", True)

    End Sub

End Class
