Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Navigation
Partial Public Class Param_Archivage_Automatique2019


    Inherits Page

#Region "Declaration des variables"

    Dim EcranEnCours As EtatEcran

    WithEvents navigation As NavigationService

    ''' <summary>
    ''' Liste contenant toutes les régions en cours de création/modification.
    ''' Cette collection est liée à la grille.
    ''' </summary>
    ''' <remarks></remarks>
    Private ListeRegionsEnCours As List(Of Region)

    ''' <summary>
    ''' Liste contenant toutes les régions sauvegardées en base.
    ''' </summary>
    ''' <remarks></remarks>
    Private ListeRegionsSource As List(Of Region)

    Private ParentPage As Param_Region

#End Region

#Region "Initialisations"
    ''' <summary>
    ''' Constructeur général
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitializeComponent()

        TraduireForm(Me)
        ucBandeauButtons.InitFermer()

        ChargerListeElement()
    End Sub

    ''' <summary>
    ''' Indique la page parent.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Init(ByVal pageRegion As Param_Region)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ParentPage = pageRegion
    End Sub
#End Region

#Region "Actions"
    ''' <summary>
    ''' Charge la liste des régions
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeElement()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            'Liste de toutes les régions et de tous les modules régionaux
            Dim ListeRegionsSource As List(Of Region) = RegionModel.GetListeElements(False)
            Dim ListeModules As List(Of ModuleRegional) = ModuleRegionalViewModel.GetListeElements()

            ' Initialisation de la source
            Me.ListeRegionsSource = ListeRegionsSource

            Dim Region_ As Region
            For Each Region_ In ListeRegionsSource
                ' One entry per module, in ListeModules' order, ticked when the region has an
                ' active row for it. A module with no row takes today's date.
                Dim lignesRegion = ModuleRegionalViewModel.GetListeElementsByCodeRegion(Region_.Code_region)
                Region_.ListeModules = New List(Of IModuleRegionalElement)
                For Each oModule In ListeModules
                    Dim ligne = lignesRegion.FirstOrDefault(Function(l) l.Code_module_regional = oModule.Code_module_regional)
                    Dim element As New ModuleRegionalRegion With {.Code_module_regional = oModule.Code_module_regional, .Date_application = If(IsNothing(ligne), Date.Today, ligne.Date_application)}
                    element.Etat.EstSelectionne = Not IsNothing(ligne) AndAlso Not ligne.Inactif.GetValueOrDefault()
                    Region_.ListeModules.Add(element)
                Next
            Next

            ' Clonage de la liste source
            ListeRegionsEnCours = CloneListe(ListeRegionsSource)

            ' Suppression de toutes les colonnes des modules
            For iCpt As Integer = 7 To dgRegions.Columns.Count - 1
                ' Each removal shifts the next module column down to index 7, so the index stays
                ' fixed. The loop bound is read once: with 11 columns it runs for 7 to 10 and
                ' removes four, keeping the first seven.
                dgRegions.Columns.RemoveAt(7)
            Next

            ' Evite de traiter l'évènement checked sur les cases des cellules lors d'un changement de liste
            dgRegions.ItemsSource = Nothing


            'Creation des colonnes de choix des modules
            Dim iCpt2 As Integer = 0
            For Each oModule In ListeModules

                ' Module n binds to position n of each region's ListeModules, filled above in the
                ' same order. The third module (iCpt2 = 2) gets columns 11 and 12, bound to
                ' ListeModules[2].
                dgRegions.Columns.Add(FlexibleDGService.CreerColumn(RenvoieNom(oModule.Code_module_regional, "MODULE_REGIONAL", "", "", "", False, True, False, ""), "ListeModules[" & iCpt2 & "].Etat.EstSelectionne", False, True, ""))
                dgRegions.Columns.Add(FlexibleDGService.CreerColumn(Traduire("Date application", False, False, ""), "ListeModules[" & iCpt2 & "].Date_application", True, False, ""))

                iCpt2 += 1

            Next

            dgRegions.ItemsSource = ListeRegionsEnCours

            ' Called after ItemsSource is set, so the header boxes reflect the freshly loaded
            ' regions.
            VerifierCheckBoxes()

        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Changement au niveau des droits d'accès sur le formulaire
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ActiverSaisie(ByVal boolaction As Boolean)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        dgRegions.IsEnabled = boolaction
    End Sub

    ''' <summary>
    ''' Changement de la visibilité des checkboxes de la Selection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VerifierCheckBoxes()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A header box is checked only when every region is checked. An empty list leaves both
        ' boxes checked.
        Dim allcocheProduits As Boolean = True
        For Each oRegion As Region In ListeRegionsEnCours
            If oRegion.Archivage_automatique = False Then
                allcocheProduits = False
                Exit For
            End If
        Next
        If allcocheProduits = True Then
            chkAllProduits.IsChecked = True
        Else
            chkAllProduits.IsChecked = False
        End If


        Dim allcocheRations As Boolean = True
        For Each oRegion As Region In ListeRegionsEnCours
            If oRegion.Archivage_automatique_ration = False Then
                allcocheRations = False
                Exit For
            End If
        Next
        If allcocheRations = True Then
            chkAllRations.IsChecked = True
        Else
            chkAllRations.IsChecked = False
        End If

    End Sub

#End Region

#Region "Enregistrement"
    ''' <summary>
    ''' Enregistrement des modifications.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function EnregistrerModifications() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Vérifie les durées
        For index = 0 To ListeRegionsEnCours.Count - 1
            If ListeRegionsEnCours(index).Archivage_automatique = True Then
                ' A duration of 0 counts as unset, so the rule fails only when both durations are
                ' 0.
                If ListeRegionsEnCours(index).Duree_modification = 0 And ListeRegionsEnCours(index).Duree_utilisation = 0 Then
                    MsgBox(Traduire("Si vous cochez l'archivage automatique des produits, au moins une durée doit être supérieure à 0.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return False
                End If
            End If

            If ListeRegionsEnCours(index).Archivage_automatique_ration = True Then
                If ListeRegionsEnCours(index).Duree_creation_ration = 0 And ListeRegionsEnCours(index).Duree_utilisation_ration = 0 Then
                    MsgBox(Traduire("Si vous cochez l'archivage automatique des rations, au moins une durée doit être supérieure à 0.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return False
                End If
            End If
        Next


        Try

            ' Mise à jour de l'état des régions
            For index = 0 To ListeRegionsEnCours.Count - 1
                ListeRegionsEnCours(index).Statut = 2
                ' The two lists are paired by index, which holds because ListeRegionsEnCours is
                ' cloned from ListeRegionsSource in the same order. Statut is set first so
                ' CopyFrom carries it over.
                ListeRegionsSource(index).CopyFrom(ListeRegionsEnCours(index))
            Next

            ' Region changes are submitted before the ModuleRegionalRegion rows are replaced. If
            ' a later submit fails, the region changes are already stored.
            db.SubmitChanges()


            'Vidage de la Table moduleRegionalRegion
            db.ModuleRegionalRegion.DeleteAllOnSubmit(From source In db.ModuleRegionalRegion Select source)

            db.SubmitChanges()

            ' Réinsertion des modules cochés de chaque région
            For Each oRegion In ListeRegionsEnCours
                For Each oModule In oRegion.ListeModules.Where(Function(m) m.Etat.EstSelectionne)
                    db.ModuleRegionalRegion.InsertOnSubmit(New ModuleRegionalRegion With {.Code_region = oRegion.Code_region, .Code_module_regional = oModule.Code_module_regional, .Date_application = oModule.Date_application, .Statut = 1})
                Next
            Next
            db.SubmitChanges()

        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try


        ' Remet l'écran dans le mode saisie
        ChargerListeElement()
        Return True
    End Function

    ''' <summary>
    ''' Enregistrement de la fiche.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Enregistre les modifications
        If EnregistrerModifications() = True Then

            ' Fermeture de la fiche
            BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If

    End Sub
#End Region

#Region "Actions diverses"
    ''' <summary>
    ''' Fermeture de la fiche.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Only the close button navigates away. When called from the Navigating handler with Me as
        ' sender, this returns True without navigating again, which avoids re-entering that
        ' handler.
        If sender.Equals(ucBandeauButtons.btnFermer) Then
            If Not IsNothing(ParentPage) Then
                NavigationService.Navigate(ParentPage)
            Else
                ' Without a parent page, closing navigates to the empty page.
                NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide())
            End If
            Return True
        End If

        Return True
    End Function

    Private MAJLocal As Boolean = False

    Private WithEvents FlexibleDGService As FlexibleDataGridService = New FlexibleDataGridService

    ''' <summary>
    ''' Si la cellule est checkée, applique cette propriété à toutes les données de la colonne.
    ''' </summary>
    ''' <param name="sender">Composant évènement : Liste</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CheckedAllChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' ItemsSource is Nothing while the list is being reloaded, so header events raised during
        ' a reload are ignored.
        Dim liste As List(Of Region) = dgRegions.ItemsSource

        If IsNothing(liste) Then Exit Sub

        ' MAJLocal is set by a per-row click just before VerifierCheckBoxes changes this header
        ' box. The flag is consumed here, so that change is not applied to every row.
        If MAJLocal = True Then
            MAJLocal = False
        Else
            For Each oRegion In liste
                oRegion.Archivage_automatique = True

            Next
            ' The button shows or hides from a comparison with the stored data. Checking all rows
            ' and then restoring them to their stored values hides it again.
            If ModificationApportee() = True Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub


    Private Sub CheckedAllUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim liste As List(Of Region) = dgRegions.ItemsSource

        If IsNothing(liste) Then Exit Sub

        If MAJLocal = True Then
            MAJLocal = False
        Else
            For Each oRegion In liste
                oRegion.Archivage_automatique = False

            Next
            If ModificationApportee() = True Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub

    Private Sub CheckedAllRationChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim liste As List(Of Region) = dgRegions.ItemsSource

        If IsNothing(liste) Then Exit Sub

        If MAJLocal = True Then
            MAJLocal = False
        Else
            For Each oRegion In liste

                oRegion.Archivage_automatique_ration = True

            Next

            If ModificationApportee() = True Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If

        End If
    End Sub


    Private Sub CheckedAllRationUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim liste As List(Of Region) = dgRegions.ItemsSource

        If IsNothing(liste) Then Exit Sub

        If MAJLocal = True Then
            MAJLocal = False

        Else
            For Each oRegion In liste

                oRegion.Archivage_automatique_ration = False


            Next
            If ModificationApportee() = True Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub

#Region "Evénements associés aux checkbox"

    Private Sub ClickChkModule() Handles FlexibleDGService.CheckBoxClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        'Verifcheckbox modifié
        MAJLocal = True
        VerifierCheckBoxes()
        If ModificationApportee() = True Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ClickChkRation(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        'Verifcheckbox modifié
        MAJLocal = True
        VerifierCheckBoxes()
        If ModificationApportee() = True Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Recherche si une modification a été entreprise sur les données.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>S'appuie sur la surcharge de .EstEgal</remarks>
    Private Function ModificationApportee() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' An empty list counts as unmodified.
        If ListeRegionsEnCours.Count <> 0 Then
            For index = 0 To ListeRegionsEnCours.Count - 1
                If Not (ListeRegionsEnCours(index).EstEgal(ListeRegionsSource(index))) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Private Sub DgProductionCurrentCellChanged(sender As Object, e As EventArgs) Handles dgRegions.CurrentCellChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)
        'Verifcheckbox modifié
        MAJLocal = True
        VerifierCheckBoxes()
        If ModificationApportee() = True Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

        ' The flag is reset here in case no header event consumed it.
        MAJLocal = False
    End Sub

    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Si la fermeture est impossible, on empêche la navigation
        If (Not BtnFermerClick(Me, New RoutedEventArgs)) Then
            e.Cancel = True
        Else
            ' On se détache du gestionnaire d'évènement de la navigation
            navigation = Nothing
        End If
    End Sub


    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The navigation service is captured on Loaded, once the page is hosted, so that leaving
        ' the page goes through the Navigating handler.
        navigation = NavigationService
    End Sub


#End Region

End Class
