' Lets the user set, per region, whether products and rations are archived automatically. The grid
' edits cloned Region objects, and the originals from RegionModel stay untouched until saving.
' Each edit, whether in a grid cell, a row checkbox or one of the two "all" checkboxes, resyncs
' the "all" boxes. It also shows the save button only when a clone differs from the original at
' the same index. Saving validates durations, copies every clone back onto its original, submits
' through db and reloads. MAJLocal is shared by the row handlers and the "all" handlers so that an
' "all" box set by code does not overwrite every row.
#Region "Imports"

Imports System.Windows.Navigation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.Linq
Imports Microsoft.Win32

#End Region

#Region "Namespace"

#End Region

Partial Public Class Param_Archivage_Automatique
#Region "Fields"

    Private EcranEnCours As EtatEcran
    WithEvents navigation As NavigationService
    ''' <summary>
    ''' Clones shown and edited in dgRegions. Item i must match item i of ListeRegionsSource,
    ''' because ModificationApportee and EnregistrerModifications pair the two lists by index.
    ''' </summary>
    Private ListeRegionsEnCours As List(Of Region)
    ''' <summary>
    ''' Objects returned by RegionModel. They receive the edited values only in
    ''' EnregistrerModifications.
    ''' </summary>
    Private ListeRegionsSource As List(Of Region)
    ''' <summary>
    ''' Page to return to on close. It is set by Init, and when it is Nothing, closing goes to the
    ''' empty page instead.
    ''' </summary>
    Private ParentPage As Param_Region
    ''' <summary>
    ''' True while a row-level handler runs VerifierCheckBoxes. The first "all" checkbox event
    ''' raised meanwhile clears it instead of applying its state to every row.
    ''' </summary>
    Private MAJLocal As Boolean = False

#End Region

#Region "Constructors"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez les éventuelles initialisations après l'appel InitializeComponent().

        'Traduction des chaînes de caractères
        TraduireForm(Me)
        ' The save button is shown later, only by the handlers below when ModificationApportee
        ' finds a difference.
        ucBandeauButtons.InitFermer()

        ChargerListeElement()
    End Sub
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' The opening page must call this for the close button to return to it; otherwise closing
    ''' navigates to the empty page.
    ''' </summary>
    Public Sub Init(ByVal pageRegion As Param_Region)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ParentPage = pageRegion
    End Sub
#End Region

#Region "Chargement"
    Private Sub ChargerListeElement()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim l As List(Of Region) = RegionModel.GetListeElements(False)
            ListeRegionsSource = l
            ' The source list keeps the stored values as the comparison baseline, and the grid is
            ' bound to a clone so edits never touch the source objects before saving.
            ListeRegionsEnCours = CloneListe(l)
            dgRegions.ItemsSource = ListeRegionsEnCours
            ' Runs after binding so the "all" boxes match the loaded rows.
            VerifierCheckBoxes()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
#End Region

#Region "Activer saisie"
    Private Sub ActiverSaisie(ByVal boolaction As Boolean)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        dgRegions.IsEnabled = boolaction
    End Sub
#End Region

#Region "Vérifier chekcbox"
    ''' <summary>
    ''' Each "all" box is checked only when every region has its flag set, and each loop stops at
    ''' the first region without it. With an empty list both flags stay True, so both boxes end up
    ''' checked. Setting IsChecked can raise the Checked or Unchecked handlers below, which is why
    ''' the row handlers set MAJLocal first.
    ''' </summary>
    Private Sub VerifierCheckBoxes()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim TousChecked As Boolean = True

        For Each regionEnCours As Region In ListeRegionsEnCours
            If Not regionEnCours.Archivage_automatique Then
                TousChecked = False
                Exit For
            End If
        Next

        If TousChecked Then
            chkAllProduits.IsChecked = True
        Else
            chkAllProduits.IsChecked = False
        End If

        Dim TousRationChecked As Boolean = True

        For Each regionEnCours As Region In ListeRegionsEnCours
            If Not regionEnCours.Archivage_automatique_ration Then
                TousRationChecked = False
                Exit For
            End If
        Next

        If TousRationChecked Then
            chkAllRations.IsChecked = True
        Else
            chkAllRations.IsChecked = False
        End If
    End Sub
#End Region

#Region "Enregistrer"
    Private Function EnregistrerModifications() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' All regions are validated before anything is written, so one bad row aborts the whole
        ' save. For example, Archivage_automatique True with Duree_modification 0 and
        ' Duree_utilisation 30 passes, while 0 and 0 shows the message and returns False.
        For regCpt As Integer = 0 To ListeRegionsEnCours.Count - 1
            If ListeRegionsEnCours(regCpt).Archivage_automatique Then
                If ListeRegionsEnCours(regCpt).Duree_modification = 0 And ListeRegionsEnCours(regCpt).Duree_utilisation = 0 Then
                    MsgBox(Traduire("Si vous cochez l'archivage automatique des produits, au moins une durée doit être supérieure à 0.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return False
                End If
            End If
            If ListeRegionsEnCours(regCpt).Archivage_automatique_ration Then
                If ListeRegionsEnCours(regCpt).Duree_creation_ration = 0 And ListeRegionsEnCours(regCpt).Duree_utilisation_ration = 0 Then
                    MsgBox(Traduire("Si vous cochez l'archivage automatique des rations, au moins une durée doit être supérieure à 0.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return False
                End If
            End If
        Next

        Try
            'Enregistrement
            For AtelierEnCours As Integer = 0 To ListeRegionsEnCours.Count - 1
                ' Each clone gets Statut 2 and is then copied onto the source object at the same
                ' index. The values sent by db.SubmitChanges are therefore those on the objects
                ' RegionModel returned; the clones are never submitted directly.
                ListeRegionsEnCours(AtelierEnCours).Statut = 2
                ListeRegionsSource(AtelierEnCours).CopyFrom(ListeRegionsEnCours(AtelierEnCours))
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
        ' Reloading after a successful submit makes the saved values the new baseline for
        ' ModificationApportee and rebinds the grid to fresh clones.
        ChargerListeElement()
        ' Returns False when SubmitChanges threw or a duration check failed, which keeps the
        ' page open.
        Return True
    End Function
#End Region

#Region "Boutons"
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If EnregistrerModifications() Then
            ' A successful save closes the page by passing btnFermer as sender, the only sender
            ' that makes the close handler navigate.
            BtnFermerClick(Me.ucBandeauButtons.btnFermer, New System.Windows.RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Navigates only when sender is btnFermer. Any other sender returns True without navigating,
    ''' which is how the Navigating handler uses it, and every path returns True.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Action sur la fenetre
        If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
            If Not IsNothing(ParentPage) Then
                NavigationService.Navigate(ParentPage)
            Else
                NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            End If
        Else
            Return True
        End If
        Return True
    End Function
#End Region

#Region "Checkboxes"
    ''' <summary>
    ''' Sets the product flag on every working copy unless MAJLocal shows the change came from
    ''' VerifierCheckBoxes, in which case it only clears the flag. ItemsSource is Nothing until
    ''' ChargerListeElement binds the grid, so earlier events are ignored.
    ''' </summary>
    Private Sub CheckedAllChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim l As List(Of Region) = dgRegions.ItemsSource
        If IsNothing(l) Then
            Exit Sub
        End If

        If MAJLocal Then
            MAJLocal = False
        Else
            For Each regionEnCours As Region In l
                regionEnCours.Archivage_automatique = True
            Next

            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as CheckedAllChecked, but clears the product flag on every row.
    ''' </summary>
    Private Sub CheckedAllUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim l As List(Of Region) = dgRegions.ItemsSource
        If IsNothing(l) Then
            Exit Sub
        End If

        If MAJLocal Then
            MAJLocal = False
        Else
            For Each regionEnCours As Region In l
                regionEnCours.Archivage_automatique = False
            Next

            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ration counterpart of CheckedAllChecked, acting on Archivage_automatique_ration.
    ''' </summary>
    Private Sub CheckedAllRationChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim l As List(Of Region) = dgRegions.ItemsSource
        If IsNothing(l) Then
            Exit Sub
        End If

        If MAJLocal Then
            MAJLocal = False
        Else
            For Each regionEnCours As Region In l
                regionEnCours.Archivage_automatique_ration = True
            Next

            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ration counterpart of CheckedAllUnchecked.
    ''' </summary>
    Private Sub CheckedAllRationUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim l As List(Of Region) = dgRegions.ItemsSource
        If IsNothing(l) Then
            Exit Sub
        End If

        If MAJLocal Then
            MAJLocal = False
        Else
            For Each regionEnCours As Region In l
                regionEnCours.Archivage_automatique_ration = False
            Next

            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub

    Private Sub ClickChkProduit(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' As in the cell-change handler, the flag is cleared at the end, so only an "all"
        ' event raised during this call is skipped.
        MAJLocal = True
        VerifierCheckBoxes()
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
        MAJLocal = False
    End Sub
    ''' <summary>
    ''' Same sequence as ClickChkProduit. VerifierCheckBoxes recomputes both "all" boxes, not only
    ''' the ration one.
    ''' </summary>
    Private Sub ClickChkRation(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        MAJLocal = True
        VerifierCheckBoxes()
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
        MAJLocal = False
    End Sub
#End Region

#Region "Vérification modif"
    ''' <summary>
    ''' Pairs clones and sources by index and returns True at the first region whose EstEgal fails.
    ''' An empty list counts as unchanged.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If ListeRegionsEnCours.Count <> 0 Then
            For semaineCpt As Integer = 0 To ListeRegionsEnCours.Count - 1
                If Not ListeRegionsEnCours(semaineCpt).EstEgal(ListeRegionsSource(semaineCpt)) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

#End Region

#Region "Modification"
    ''' <summary>
    ''' Runs each time the grid's current cell moves, recomputing the "all" boxes and the save
    ''' button from the current working copies.
    ''' </summary>
    Private Sub DgProductionCurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgRegions.CurrentCellChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        MAJLocal = True
        VerifierCheckBoxes()
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
        MAJLocal = False
    End Sub
#End Region

#Region "NavigationService"

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' With Me as sender, BtnFermerClick returns True without navigating again, so the Else
        ' branch runs. Clearing the WithEvents field unhooks this handler, so later navigations
        ' are not intercepted through it.
        If Not BtnFermerClick(Me, New System.Windows.RoutedEventArgs) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub

#End Region

#Region "Evenements Page"
    Private Sub ParamAtelierLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Hooks Navigating on each load, because the handler above unhooks itself by clearing this
        ' field.
        navigation = NavigationService
    End Sub
#End Region

End Class

#Region "End Namespace"
#End Region
