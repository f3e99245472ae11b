Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Page with three tabs, each pairing an available grid (left) with a chosen grid (right). Moves
''' between the two grids change only the in-memory lists. The bandeau action button then applies to
''' the whole chosen list of the visible tab and writes through Declarations.db.
''' </summary>
Public Class SuppressionCalcul2015
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Traduire le formulaire
        GestionApplication.TraduireForm(Me)

        ' Initialiser le bandeau de boutons
        ucBandeauButtons.InitFermer()
        ucBandeauButtons.AfficherBtnInfo()

        'Charger toute la liste des calculs
        ChargerListeCalculs()

        'Charger toute la liste des calculs archivés 
        ChargerListeCalculsArichives()

        'Cacher le bouton Supprimer 
        ucBandeauButtons.btnSupprimer.Visibility = Visibility.Collapsed

        'Cacher le UserControl InformationCalcul 
        grdInformation.Visibility = Visibility.Collapsed

        'Initialisation par défaut de la page avec ongles Suppression selectionnée
        grdCalcul.Visibility = Visibility.Visible

    End Sub

#Region "Functions"

    ''' <summary>
    ''' Charger toute la liste des calculs
    ''' </summary>
    ''' <remarks>Modifié le 26/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub ChargerListeCalculs()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Initialise la datagrid avec la liste des calculs
            dgCalcul.ItemsSource = CalculRepository.GetListeCalcul(False)
        Catch ex As System.Exception
            ' On failure the error is only logged and the grid keeps its previous ItemsSource,
            ' which is Nothing on the first load.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Charger toute la liste des calculs archivés 
    ''' </summary>
    ''' <remarks>Créé le 26/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub ChargerListeCalculsArichives()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'Récupérer Charger la liste des calculs archivés 
            Dim liste = CalculRepository.GetListeCalcul(True)

            'Initialise la datagrid avec la liste des calculs archivés
            dgCalculRecuperation.ItemsSource = liste.ToList()
            dgCalculArchive.ItemsSource = liste.ToList()
        Catch ex As System.Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Bouton flèche droite pour mettre un calcul dans la liste utilisable
    ''' </summary>
    ''' <remarks>Modifié le 16/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub BtnDownClick(sender As Object, e As RoutedEventArgs) Handles btnDown.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Moves the whole selection of dgCalcul, not only the clicked row, into dgCalculChoisi.
        ' Does nothing when dgCalcul has no selection. The move handlers treat both ItemsSource
        ' values as List(Of Calcul), so every source given to these grids must be one at run time.
        ' The chosen list is created on first use and keeps insertion order.
        Dim ListeCalculs As List(Of Calcul)

        'Retourne dans un booléen si l'element de la datagrid est nothing
        If IsNothing(dgCalcul.SelectedItem) = False Then

            'Récupère la liste des calculs de la datagrid 
            ListeCalculs = dgCalculChoisi.ItemsSource

            'Si la liste est vide ou endommagé 
            If IsNothing(ListeCalculs) Then

                'Créer une nouvelle liste
                ListeCalculs = New List(Of Calcul)
            End If

            'Ajouter tous les calculs selectionnés
            ListeCalculs.AddRange(dgCalcul.SelectedItems.Cast(Of Calcul))

            'remet la source de la datagrid à null
            dgCalculChoisi.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculChoisi.ItemsSource = ListeCalculs

            'Récupère la liste des calculs de la datagrid 
            Dim EmployeList As List(Of Calcul) = dgCalcul.ItemsSource

            'Supprimer tous les calculs selectionnés
            For Each calculSelectionne In dgCalcul.SelectedItems
                ' List(Of Calcul) raises no change notification, so the grid's SelectedItems stays
                ' intact while this loop removes from the list. The source is then cleared and
                ' reassigned because assigning the same instance again would not make the grid
                ' re-read the list. Both grids share the same Calcul objects, so Remove finds the
                ' moved items.
                EmployeList.Remove(calculSelectionne)
            Next

            'remet la source de la datagrid à null
            dgCalcul.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalcul.ItemsSource = EmployeList

            'Reset la selection
            dgCalcul.SelectedItem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Bouton flèche gauche pour retirer un calcul de la liste utilisable
    ''' </summary>
    ''' <remarks>Modifié le 16/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub BtnUpClick(sender As Object, e As RoutedEventArgs) Handles btnUp.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Moves the selection of dgCalculChoisi back to dgCalcul. dgCalcul is rebuilt as a new
        ' list sorted by Nom; the chosen list keeps its instance and order. For example, available
        ' C, A plus returned B shows A, B, C.
        Dim ListeCodeCalculs As List(Of Integer)
        Dim ListeCalculs As List(Of Calcul)
        Dim EmployeList As List(Of Calcul)

        'Retourne dans un booléen si l'element de la datagrid est nothing
        If IsNothing(dgCalculChoisi.SelectedItem) = False Then

            'Récupérer la liste des Codes Calcul à remettre dans la ListBox
            ListeCodeCalculs = dgCalculChoisi.SelectedItems.Cast(Of Object)().Select(Function(item) DirectCast(item, Calcul).Code_calcul).ToList()

            'Récupère la liste des calculs de la datagrid 
            ListeCalculs = dgCalculChoisi.ItemsSource

            'Récupère la liste des calculs de la datagrid 
            EmployeList = dgCalcul.ItemsSource

            'Ajouter tous les calculs selectionnés
            EmployeList.AddRange(dgCalculChoisi.SelectedItems.Cast(Of Calcul))

            'remet la source de la datagrid à null
            dgCalcul.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalcul.ItemsSource = EmployeList.OrderBy(Function(emp) emp.Nom).ToList

            'Supprimer tous les calculs selectionnés
            For Each calculSelectionne In dgCalculChoisi.SelectedItems
                ' Same as in BtnDownClick: the selection is still intact here because removing
                ' from the plain list does not notify the grid.
                ListeCalculs.Remove(calculSelectionne)
            Next

            'remet la source de la datagrid à null
            dgCalculChoisi.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculChoisi.ItemsSource = ListeCalculs

            'Reset la selection
            dgCalculChoisi.SelectedItem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Bouton flèche droite pour mettre un calcul dans la liste utilisable de l'archivage
    ''' </summary>
    ''' <remarks>Créé le 16/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub BtnDownArchiveClick(sender As Object, e As RoutedEventArgs) Handles btnDownArchive.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Same move as BtnDownClick for the Suppression tab, from dgCalculArchive to
        ' dgCalculArchiveChoisi.
        Dim ListeCalculs As List(Of Calcul)

        'Retourne dans un booléen si l'element de la datagrid est nothing
        If IsNothing(dgCalculArchive.SelectedItem) = False Then

            'Récupère la liste des calculs de la datagrid 
            ListeCalculs = dgCalculArchiveChoisi.ItemsSource

            'Si la liste est vide ou endommagé 
            If IsNothing(ListeCalculs) Then

                'Créer une nouvelle liste
                ListeCalculs = New List(Of Calcul)
            End If

            'Ajouter tous les calculs selectionnés
            ListeCalculs.AddRange(dgCalculArchive.SelectedItems.Cast(Of Calcul))

            'remet la source de la datagrid à null
            dgCalculArchiveChoisi.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculArchiveChoisi.ItemsSource = ListeCalculs

            'Récupère la liste des calculs de la datagrid 
            Dim EmployeList As List(Of Calcul) = dgCalculArchive.ItemsSource

            'Supprimer tous les calculs selectionnés
            For Each calculSelectionne In dgCalculArchive.SelectedItems
                EmployeList.Remove(calculSelectionne)
            Next

            'remet la source de la datagrid à null
            dgCalculArchive.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculArchive.ItemsSource = EmployeList

            'Reset la selection
            dgCalculArchive.SelectedItem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Bouton flèche gauche pour retirer un calcul de la liste utilisable de l'archivage
    ''' </summary>
    ''' <remarks>Créé le 16/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub BtnUpArchiveClick(sender As Object, e As RoutedEventArgs) Handles btnUpArchive.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Same return move as BtnUpClick for the Suppression tab. dgCalculArchive is re-sorted by
        ' Nom into a new list.
        Dim ListeCodeCalculs As List(Of Integer)
        Dim ListeCalculs As List(Of Calcul)
        Dim EmployeList As List(Of Calcul)

        'Retourne dans un booléen si l'element de la datagrid est nothing
        If IsNothing(dgCalculArchiveChoisi.SelectedItem) = False Then

            'Récupérer la liste des Codes Calcul à remettre dans la ListBox
            ListeCodeCalculs = dgCalculArchiveChoisi.SelectedItems.Cast(Of Object) _
                .Select(Function(item) DirectCast(item, Calcul).Code_calcul).ToList()

            'Récupère la liste des calculs de la datagrid 
            ListeCalculs = dgCalculArchiveChoisi.ItemsSource

            'Récupère la liste des calculs de la datagrid 
            EmployeList = dgCalculArchive.ItemsSource

            'Ajouter tous les calculs selectionnés
            EmployeList.AddRange(dgCalculArchiveChoisi.SelectedItems.Cast(Of Calcul))

            'remet la source de la datagrid à null
            dgCalculArchive.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculArchive.ItemsSource = EmployeList.OrderBy(Function(emp) emp.Nom).ToList

            'Supprimer tous les calculs selectionnés
            For Each calculSelectionne In dgCalculArchiveChoisi.SelectedItems
                ListeCalculs.Remove(calculSelectionne)
            Next

            'remet la source de la datagrid à null
            dgCalculArchiveChoisi.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculArchiveChoisi.ItemsSource = ListeCalculs

            'Reset la selection
            dgCalculArchiveChoisi.SelectedItem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Bouton flèche droite pour mettre un calcul dans la liste utilisable de la récupération
    ''' </summary>
    ''' <remarks>Créé le 16/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub BtnDownRecuperationClick(sender As Object, e As RoutedEventArgs) Handles btnDownRecuperation.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Same move as BtnDownClick for the Récupération tab, from dgCalculRecuperation to
        ' dgCalculChoisiRecuperation.
        Dim ListeCalculs As List(Of Calcul)

        'Retourne dans un booléen si l'element de la datagrid est nothing
        If IsNothing(dgCalculRecuperation.SelectedItem) = False Then

            'Récupère la liste des calculs de la datagrid 
            ListeCalculs = dgCalculChoisiRecuperation.ItemsSource

            'Si la liste est vide ou endommagé 
            If IsNothing(ListeCalculs) Then

                'Créer une nouvelle liste
                ListeCalculs = New List(Of Calcul)
            End If

            'Ajouter tous les calculs selectionnés
            ListeCalculs.AddRange(dgCalculRecuperation.SelectedItems.Cast(Of Calcul))

            'remet la source de la datagrid à null
            dgCalculChoisiRecuperation.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculChoisiRecuperation.ItemsSource = ListeCalculs

            'Récupère la liste des calculs de la datagrid 
            Dim EmployeList As List(Of Calcul) = dgCalculRecuperation.ItemsSource

            'Supprimer tous les calculs selectionnés
            For Each calculSelectionne In dgCalculRecuperation.SelectedItems
                EmployeList.Remove(calculSelectionne)
            Next

            'remet la source de la datagrid à null
            dgCalculRecuperation.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculRecuperation.ItemsSource = EmployeList

            'Reset la selection
            dgCalculRecuperation.SelectedItem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Bouton flèche gauche pour retirer un calcul de la liste utilisable de la récupération
    ''' </summary>
    ''' <remarks>Créé le 16/04/2011 Par WApplication 12.7.x</remarks>
    Private Sub BtnUpRecuperationClick(sender As Object, e As RoutedEventArgs) Handles btnUpRecuperation.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Same return move as BtnUpClick for the Récupération tab. dgCalculRecuperation is
        ' re-sorted by Nom into a new list.
        Dim ListeCodeCalculs As List(Of Integer)
        Dim ListeCalculs As List(Of Calcul)
        Dim EmployeList As List(Of Calcul)

        'Retourne dans un booléen si l'element de la datagrid est nothing
        If IsNothing(dgCalculChoisiRecuperation.SelectedItem) = False Then

            'Récupérer la liste des Codes Calcul à remettre dans la ListBox
            ListeCodeCalculs = dgCalculChoisiRecuperation.SelectedItems.Cast(Of Object) _
                .Select(Function(item) DirectCast(item, Calcul).Code_calcul).ToList()

            'Récupère la liste des calculs de la datagrid 
            ListeCalculs = dgCalculChoisiRecuperation.ItemsSource

            'Récupère la liste des calculs de la datagrid 
            EmployeList = dgCalculRecuperation.ItemsSource

            'Ajouter tous les calculs selectionnés
            EmployeList.AddRange(dgCalculChoisiRecuperation.SelectedItems.Cast(Of Calcul))

            'remet la source de la datagrid à null
            dgCalculRecuperation.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculRecuperation.ItemsSource = EmployeList.OrderBy(Function(emp) emp.Nom).ToList

            'Supprimer tous les calculs selectionnés
            For Each calculSelectionne In dgCalculChoisiRecuperation.SelectedItems
                ListeCalculs.Remove(calculSelectionne)
            Next

            'remet la source de la datagrid à null
            dgCalculChoisiRecuperation.ItemsSource = Nothing

            'dans la datagrid identifiée par son nom dgCalculChoisi, on veut y mettre la source de données,
            'c'est à dire ma ListeCalculs
            dgCalculChoisiRecuperation.ItemsSource = ListeCalculs

            'Reset la selection
            dgCalculChoisiRecuperation.SelectedItem = Nothing
        End If

    End Sub

#End Region

    '---------------------- INTEGRATION WPF --------------------------------
    '---- EVENEMENTS CONTROLES
#Region "DgCalculChoisi"

    ''' <summary>
    ''' Event dans le cas d'un double click sur la datagrid ou click sur l'image.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub DgCalculChoisiMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) _
                Handles dgCalculChoisi.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The parent of the clicked element is tested so that only a double click on a row cell's
        ' content, whose text sits directly in a ContentPresenter, triggers a move. The move then
        ' uses the grid's whole current selection.
        Dim clicSource As DependencyObject =
                System.Windows.Media.VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        If TypeOf clicSource Is System.Windows.Controls.ContentPresenter Then

            'appel de l'event
            BtnUpClick(sender, New RoutedEventArgs())
        End If

    End Sub

    ''' <summary>
    ''' Event dans le cas d'un double click sur la datagrid ou click sur l'image.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub DgCalculMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgCalcul.MouseDoubleClick

        ' Same ContentPresenter test as above. A double click on the available list moves the
        ' selection to the chosen list.
        Dim clicSource As DependencyObject =
                System.Windows.Media.VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        If TypeOf clicSource Is System.Windows.Controls.ContentPresenter Then

            'appel de l'event
            BtnDownClick(sender, New RoutedEventArgs())
        End If

    End Sub

    ''' <summary>
    ''' Event dans le cas d'un double click sur la datagrid ou click sur l'image.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub dgCalculArchive_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) _
        Handles dgCalculArchive.MouseDoubleClick

        ' Same ContentPresenter test, moving from the archived list to the Suppression chosen
        ' list.
        Dim clicSource As DependencyObject =
                System.Windows.Media.VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        If TypeOf clicSource Is System.Windows.Controls.ContentPresenter Then

            'appel de l'event
            BtnDownArchiveClick(sender, New RoutedEventArgs())
        End If

    End Sub

    ''' <summary>
    ''' Event dans le cas d'un double click sur la datagrid ou click sur l'image.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub dgCalculArchiveChoisi_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) _
        Handles dgCalculArchiveChoisi.MouseDoubleClick

        ' Same ContentPresenter test, moving the Suppression chosen selection back.
        Dim clicSource As DependencyObject =
                System.Windows.Media.VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        If TypeOf clicSource Is System.Windows.Controls.ContentPresenter Then

            'appel de l'event
            BtnUpArchiveClick(sender, New RoutedEventArgs())
        End If

    End Sub

    ''' <summary>
    ''' Event dans le cas d'un double click sur la datagrid ou click sur l'image.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub DgCalculChoisiRecuperationMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) _
        Handles dgCalculChoisiRecuperation.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Same ContentPresenter test, moving the Récupération chosen selection back.
        Dim clicSource As DependencyObject =
                System.Windows.Media.VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        If TypeOf clicSource Is System.Windows.Controls.ContentPresenter Then

            'appel de l'event
            BtnUpRecuperationClick(sender, New RoutedEventArgs())
        End If

    End Sub

    ''' <summary>
    ''' Event dans le cas d'un double click sur la datagrid ou click sur l'image.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub DgCalculRecuperationMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) _
        Handles dgCalculRecuperation.MouseDoubleClick

        ' Same ContentPresenter test, moving from the archived list to the Récupération chosen
        ' list.
        Dim clicSource As DependencyObject =
                System.Windows.Media.VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        If TypeOf clicSource Is System.Windows.Controls.ContentPresenter Then

            'appel de l'event
            BtnDownRecuperationClick(sender, New RoutedEventArgs())
        End If

    End Sub

#End Region

    '---------------------- INTEGRATION WPF --------------------------------
    '-- EVENTS BOUTONS IMAGES
    ''' <summary>
    ''' Event dans le cas d'un click sur le bouton information.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.  - Modifié le 07/04/2011
    ''' par WApplication 12.4.x: L'écran s’affiche directement dans cette page à la place du la page Principale.</remarks>
    Private Sub BtnInformationCalculClick(sender As Object, e As RoutedEventArgs) _
            Handles ucBandeauButtons.BtnInformationClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Shows the details of one calculation from the visible tab. With extended selection,
        ' SelectedItem is the first selected row only.
        Dim calculChoisi As Calcul = Nothing

        If IsEquals(tabCtrlCalcul.SelectedItem, tabSuppression) Then
            If IsNothing(dgCalculArchiveChoisi.SelectedItem) = False Then
                calculChoisi = dgCalculArchiveChoisi.SelectedItem
            End If

            ' The available grid is checked after the chosen grid, so its selection wins when both
            ' grids of the tab have one. Only the Archivage grids clear each other's selection.
            If IsNothing(dgCalculArchive.SelectedItem) = False Then
                calculChoisi = dgCalculArchive.SelectedItem
            End If

        Else
            ' Any tab other than Suppression and Archivage falls to the Récupération grids.
            If IsEquals(tabCtrlCalcul.SelectedItem, tabArchivage) Then
                If IsNothing(dgCalculChoisi.SelectedItem) = False Then
                    calculChoisi = dgCalculChoisi.SelectedItem
                End If

                If IsNothing(dgCalcul.SelectedItem) = False Then
                    calculChoisi = dgCalcul.SelectedItem
                End If
            Else
                If IsNothing(dgCalculChoisiRecuperation.SelectedItem) = False Then
                    calculChoisi = dgCalculChoisiRecuperation.SelectedItem
                End If

                If IsNothing(dgCalculRecuperation.SelectedItem) = False Then
                    calculChoisi = dgCalculRecuperation.SelectedItem
                End If
            End If
        End If

        ' Nothing here means neither grid of the visible tab has a selected row.
        If IsNothing(calculChoisi) Then
            MsgBox(Traduire("Choisissez d'abord un calcul !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        'Passer le grid information calcul visible 
        grdInformation.Visibility = Visibility.Visible

        'Désactiver la Gridcalcul
        grdCalcul.IsEnabled = False

        'Initialiser l'UC
        ucInformationCalcul.Init(calculChoisi)

    End Sub

    ''' <summary>
    ''' Event quand on clique sur le bouton fermer du grdform InformationCalcul
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x</remarks>
    Private Sub UCInformationCalculFermer(sender As Object, e As System.EventArgs) _
        Handles ucInformationCalcul.Fermer

        ' Hides the details overlay and re-enables grdCalcul, which Info disabled.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Passer le grid information calcul invisible 
        grdInformation.Visibility = Visibility.Collapsed

        'Activer la Gridcalcul
        grdCalcul.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Event quand on clique sur le bouton fermer du grdform verrous
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x</remarks>
    Private Sub UCVerrousFermer(sender As Object, e As System.EventArgs) _
        Handles ucVerrous.Fermer

        ' Hides the lock overlay and re-enables grdCalcul.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Passer le grid verrou invisible 
        grdVerrous.Visibility = Visibility.Collapsed

        'Activer la Gridcalcul
        grdCalcul.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Event dans le cas d'un click sur le bouton supprimer.
    ''' </summary>
    ''' <remarks>Créé le 06/07/2010 par WApplication 9.6.x.
    ''' <para>Modifié le 29/09/2010 par WApplication 10.3.x [Gestion des éléments verrouillés en multisélection]</para>
    ''' <para>Modifié le 21/03/ 2011 par WApplication 12.1.x [Ajout de la gestion de la suppression dans l'archivage]</para></remarks>
    Public Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) _
        Handles ucBandeauButtons.BtnArchiverClick, ucBandeauButtons.BtnRecupererClick, ucBandeauButtons.BtnSupprimerClick

        ' One handler for the Archiver, Récupérer and Supprimer buttons. The visible tab, not the
        ' button clicked, decides the action. Each tab shows only its own button, so the two
        ' agree.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim intMsgBox As Integer
        Dim strQuestion As String

        ' Only a Nothing source is refused. An empty list left after moving every item back, or
        ' after a previous action, passes this check.
        If IsEquals(tabCtrlCalcul.SelectedItem, tabSuppression) Then
            'Vérifie qu'un calcul soit sélectionné
            If IsNothing(dgCalculArchiveChoisi.ItemsSource) Then
                MsgBox(Traduire("Choisissez d'abord un calcul !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End If

            'Récupérer le cacul choisi 
            Dim calculsChoisis As List(Of Calcul) = DirectCast(dgCalculArchiveChoisi.ItemsSource, List(Of Calcul))

            'Récupérer la valeur de la popup pour savoir si on doit la supprimer ou pas
            If calculsChoisis.Count = 1 Then
                strQuestion = Traduire("Etes-vous sûr de vouloir supprimer ce calcul ?", False, False, "")
            Else
                strQuestion = Traduire("Etes-vous sûr de vouloir supprimer ces calculs ?", False, False, "")
            End If

            ' The confirmation result is compared to MsgBoxResult.Ok through an Integer. Cancel
            ' skips the action, but the lists are still reloaded at the end.
            intMsgBox = MsgBox(strQuestion, MsgBoxStyle.OkCancel, Nothing)

            ' Collects the names of calculations that could not be deleted, each followed by
            ' vbCrLf.
            Dim listNom As String = ""
            'Si Ok 
            If intMsgBox = MsgBoxResult.Ok Then

                'Initialisation des variables
                Dim newListeCalcul As New List(Of Calcul)

                'Met le curseur en mode "Sablier"
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                'On supprime les calculs choisis
                For Each calculChoisi In calculsChoisis
                    ' A calculation that fails the CalculSupprimable check is skipped and named in
                    ' the message. The others in the same batch are still deleted.
                    If CalculViewModel.CalculSupprimable(calculChoisi.Code_calcul, calculChoisi.Code_user,
                                                         calculChoisi.Code_region_user) Then

                        'Deletage du calcul
                        CalculViewModel.SupprimerCalcul(calculChoisi.Code_calcul, calculChoisi.Code_user,
                                                        calculChoisi.Code_region_user)
                    Else
                        listNom = listNom & calculChoisi.Nom & vbCrLf
                    End If
                Next

                'Validation
                Declarations.db.SubmitChanges()

                'Remplissage de la dataGrid nouvelle liste de Calcul
                dgCalculArchiveChoisi.ItemsSource = newListeCalcul

                'Restaure le type de curseur par défaut
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

                ' Count on a String is the LINQ character count, so this is true as soon as one
                ' name was collected. In that case the in-use message replaces the success
                ' message.
                If listNom.Count > 0 Then
                    Dim text As String
                    ' The wording depends on ApplicationJalveLio.Icownic. Both messages say the
                    ' listed calculations are in use elsewhere.
                    If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                        text = Traduire("Impossible de supprimer ces calculs, ils sont utilisés dans un programme alimentaire !", False, False, "")
                    Else
                        text = Traduire("Impossible de supprimer ces calculs, ils sont utilisés dans un Nutri Road Book ou une épuisette !", False, False, "")
                    End If
                    listNom = Left(listNom, listNom.Length - 1)
                    MsgBox(listNom & " : " & text, MsgBoxStyle.OkOnly, Nothing)
                Else
                    MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
        Else
            If IsEquals(tabCtrlCalcul.SelectedItem, tabArchivage) Then
                'Vérifie qu'un calcul soit sélectionné
                If IsNothing(dgCalculChoisi.ItemsSource) Then
                    MsgBox(Traduire("Choisissez d'abord un calcul !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If

                'Récupérer le cacul choisi 
                Dim calculsChoisis As List(Of Calcul) = DirectCast(dgCalculChoisi.ItemsSource, List(Of Calcul))

                'Récupérer la valeur de la popup pour savoir si on doit la supprimer ou pas
                If calculsChoisis.Count = 1 Then
                    strQuestion = Traduire("Etes-vous sûr de vouloir archiver ce calcul ?", False, False, "")
                Else
                    strQuestion = Traduire("Etes-vous sûr de vouloir archiver ces calculs ?", False, False, "")
                End If

                intMsgBox = MsgBox(strQuestion, MsgBoxStyle.OkCancel, Nothing)

                'Si Ok 
                If intMsgBox = MsgBoxResult.Ok Then

                    'Initialisation des variables
                    Dim newListeCalcul As New List(Of Calcul)

                    'Met le curseur en mode "Sablier"
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                    'On archive les calculs choisis
                    For Each calculChoisi In calculsChoisis
                        ' Each calculation is archived in turn. A single SubmitChanges after the
                        ' loop then writes the whole batch.
                        CalculViewModel.ArchiverCalcul(calculChoisi)
                    Next

                    'Validation
                    Declarations.db.SubmitChanges()

                    'Remplissage de la dataGrid nouvelle liste de Calcul
                    dgCalculChoisi.ItemsSource = newListeCalcul

                    'Restaure le type de curseur par défaut
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

                    MsgBox(Traduire("Archivage effectué !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            Else
                'Vérifie qu'un calcul soit sélectionné
                If IsNothing(dgCalculChoisiRecuperation.ItemsSource) Then
                    MsgBox(Traduire("Choisissez d'abord un calcul !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If

                'Récupérer les  cacul choisis 
                Dim calculsChoisis As List(Of Calcul) = DirectCast(dgCalculChoisiRecuperation.ItemsSource, List(Of Calcul))

                'Initialisation des variables
                Dim newListeCalcul As New List(Of Calcul)

                'Met le curseur en mode "Sablier"
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                'On récupère les calculs choisis
                For Each calculChoisi In calculsChoisis
                    ' Récupération asks for no confirmation. Setting Archive on the Calcul objects
                    ' is written by SubmitChanges only if those objects are tracked by
                    ' Declarations.db.
                    calculChoisi.Archive = False
                Next

                'Validation
                Declarations.db.SubmitChanges()

                'Remplissage de la dataGrid nouvelle liste de Calcul
                dgCalculChoisiRecuperation.ItemsSource = newListeCalcul

                'Restaure le type de curseur par défaut
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

                MsgBox(Traduire("Récupération effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
        End If

        'Vider les listes des calculs choisis avant de recharger les listes complètes
        dgCalculChoisi.ItemsSource = Nothing
        dgCalculArchiveChoisi.ItemsSource = Nothing
        dgCalculChoisiRecuperation.ItemsSource = Nothing

        'Charger toute la liste des calculs
        ChargerListeCalculs()

        'Charger toute la liste des calculs archivés 
        ChargerListeCalculsArichives()

    End Sub

#Region "Selection Datagrid"

    ''' <summary>
    ''' Event dans le cas d'un click sur le boutons (vider la liste des calculs utilisables) 
    ''' </summary>
    ''' <remarks>Créé le 07/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub DgCalculMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) _
        Handles dgCalcul.MouseDown

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Pressing the mouse on one Archivage grid clears the other's selection, so Info and the
        ' arrow buttons act on one side only.
        dgCalculChoisi.SelectedItem = Nothing

    End Sub

    ''' <summary>
    ''' Event dans le cas d'un click sur le boutons (vider la liste des calculs utilisables) 
    ''' </summary>
    ''' <remarks>Créé le 07/07/2010 par WApplication 9.6.x.</remarks>
    Private Sub DgCalculChoisiMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) _
        Handles dgCalculChoisi.MouseDown

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Mirror of DgCalculMouseDown for the chosen grid.
        dgCalcul.SelectedItem = Nothing

    End Sub

    ''' <summary>
    ''' Event quand on selectionne un element de la DataGrid dgCalcul
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Créé le 07/07/2010 par WApplication 9.6.x</remarks>
    Private Sub DgCalculSelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles dgCalcul.SelectionChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Clearing only when this grid gained a selection stops the SelectedItem = Nothing resets
        ' in the move handlers from also clearing the other grid. The reset here raises the other
        ' grid's SelectionChanged with Nothing, which does nothing, so the two handlers do not
        ' loop.
        If IsNothing(dgCalcul.SelectedItem) = False Then

            'Reset la selection
            dgCalculChoisi.SelectedItem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Event quand on selectionne un élément de la DataGrid dgCalculChoisi
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Créé le 07/07/2010 par WApplication 9.6.x</remarks>
    Private Sub DgCalculChoisiSelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles dgCalculChoisi.SelectionChanged

        'Retourne dans un booléen si l'element de la datagrid est nothing
        If IsNothing(dgCalculChoisi.SelectedItem) = False Then

            'Reset la selection
            dgCalcul.SelectedItem = Nothing
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Event clic sur la croix de fermeture. Ferme la page.
    ''' </summary>
    ''' <remarks>Créé le 01/05/2014</remarks>
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) _
        Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The page shown after closing depends on ApplicationJalveLio.Icownic.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            NavigationService.Navigate(New CalculVide)
        Else
            NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If

    End Sub

    ''' <summary>
    ''' Cache ou affiche le bouton archiver suivant l'onglet
    ''' <para>ou le recuperer</para>
    ''' </summary>
    ''' <remarks>Créé le 22/04/2011 par WApplication 12.8.x</remarks>
    Private Sub TabCtrlCalculSelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles tabCtrlCalcul.SelectionChanged

        'Cacher tous les boutons
        ucBandeauButtons.btnArchiver.Visibility = Visibility.Collapsed
        ' Every action button is hidden first, so exactly one stays visible for the selected tab.
        ucBandeauButtons.btnSupprimer.Visibility = Visibility.Collapsed
        ucBandeauButtons.btnRecuperer.Visibility = Visibility.Collapsed

        ' SelectionChanged also bubbles up from the DataGrids inside the tabs. This handler reads
        ' only the selected tab, so those extra calls leave the same button visible.
        If IsEquals(tabCtrlCalcul.SelectedItem, tabSuppression) Then
            ucBandeauButtons.btnSupprimer.Visibility = Visibility.Visible
        Else
            If IsEquals(tabCtrlCalcul.SelectedItem, tabArchivage) Then
                ucBandeauButtons.btnArchiver.Visibility = Visibility.Visible
            Else
                ucBandeauButtons.btnRecuperer.Visibility = Visibility.Visible
            End If
        End If

    End Sub

End Class
