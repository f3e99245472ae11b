' A WPF page lets the user reorder categories by moving the selected one up or down, then saves
' the new display order. Categories are loaded once, sorted by Ordre_affichage into a source list,
' and each is copied into a working list bound to the list view. Moves edit only these working
' copies. Change detection compares the two lists index by index, and saving copies each working
' item onto the source item at the same index before submitting to the database. Closing with
' unsaved changes asks whether to save first.
Imports System.ComponentModel
Imports System.Windows

Public Class Param_Ordre_Affichage

    ''' <summary>
    ''' Holds the loaded objects, which are the ones written back on save; ListeCategoriesEnCours
    ''' holds detached copies that the user edits.
    ''' </summary>
    Private ListeCategoriesSource As List(Of Categorie)
    Private ListeCategoriesEnCours As List(Of Categorie)
    ''' <summary>
    ''' Scratch values for the move handlers. CategorieSource is the selected working item, not an
    ''' element of ListeCategoriesSource.
    ''' </summary>
    Private CategorieEnCours As Categorie
    Private CategorieSource As Categorie
    
    ''' <summary>
    '''     Sorting Items 
    ''' </summary>
    Public Property Sorting As System.Windows.Forms.SortOrder

    Public Sub New()
        InitializeComponent()

        'Traduction de la page
        GestionApplication.TraduireForm(Me)

        'Affichage du bandeau
        ucBandeauButtons.InitValiderFermer()

        'Affichage des fleches droites
        ucBandeauButtons.btnDown.Visibility = Windows.Visibility.Visible
        ucBandeauButtons.btnUp.Visibility = Windows.Visibility.Visible

        'Charger la liste
        ChargerListeElement()

        ' Validate starts hidden because nothing has changed yet; the move handlers show it only
        ' when the lists differ.
        ucBandeauButtons.btnValider.Visibility = Windows.Visibility.Collapsed


    End Sub


#Region "Fonction générique de list"

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim ListeCategories As List(Of Categorie) = CategorieViewModel.GetListeElements(True)

            ' Sorting once here and copying in the same order makes index i refer to the same
            ' category in both lists, which ModificationApportee and SauvegarderOrdre rely on.
            ListeCategoriesSource = ListeCategories.OrderBy(Function(x) x.Ordre_affichage).ToList
            ListeCategoriesEnCours = New List(Of Categorie)

            For Each uneCategorie In ListeCategoriesSource
                Dim CategorieManipulee As New Categorie
                ' Working on a copy keeps the source objects untouched until the user saves.
                CategorieManipulee.CopyFrom(uneCategorie)
                ListeCategoriesEnCours.Add(CategorieManipulee)
            Next
            Me.lvCategories.ItemsSource = ListeCategoriesEnCours
            Me.DataContext = ListeCategoriesEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' On failure both lists are emptied, so later comparisons and saves loop zero times.
            ListeCategoriesSource = New List(Of Categorie)
            ListeCategoriesEnCours = New List(Of Categorie)
            Me.lvCategories.ItemsSource = ListeCategoriesEnCours
        End Try
    End Sub

    ''' <summary>
    ''' Compares by position only. This works because moves change Ordre_affichage values and
    ''' re-sort the view, never the order of the underlying list.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For i = 0 To ListeCategoriesEnCours.Count - 1
            If Not ListeCategoriesEnCours(i).EstEgal(ListeCategoriesSource(i)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' ItemsSource is the same working list assigned at load time.
        ListeCategoriesEnCours = Me.lvCategories.ItemsSource

            'On sauvegarde les éléments
        If Not SauvegarderOrdre() Then
            Return False
        End If
        ucBandeauButtons.btnValider.Visibility = Windows.Visibility.Collapsed
        Return True
    End Function

    Private Function SauvegarderOrdre() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'on va recopier les catégories dans la bonne table
            'en positionnant leur état à "modifié"
            For i = 0 To ListeCategoriesEnCours.Count - 1
                'On change le statut
                ListeCategoriesEnCours(i).Statut = 2
                ' Writes the working values onto the source object at the same index. The submit
                ' runs once per item, and any exception discards pending updates and reports
                ' failure.
                ListeCategoriesSource(i).CopyFrom(ListeCategoriesEnCours(i))
                ' mise a jour BD
                Declarations.db.SubmitChanges()

            Next
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardUpdates()
            Return False
        End Try


    End Function

#End Region

#Region "Gestion bandeau"

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim Retour As Integer
        ' Yes navigates away only if saving succeeded, so a failed save keeps the page open.
        ' Cancel stays on the page, and No leaves without saving.
        If ModificationApportee() Then
            'Proposer d'enregistrer les modifications
            Retour = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
            If Retour = Windows.MessageBoxResult.Yes Then
                If EnregistrerModifications() Then
                    'Revenir sur la page d'accueil
                    Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                End If
            ElseIf Retour = Windows.MessageBoxResult.Cancel Then
                Exit Sub
            Else
                'Revenir sur la page d'accueil
                Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            End If
        Else
            'Revenir sur la page d'accueil
            Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub


    ''' <summary>
    ''' deplace l'élément sélectionné vers le haut
    ''' </summary>
    Private Sub BtnUpClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnUpClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If IsNothing(lvCategories.SelectedItem) Then
            Exit Sub
        End If

        CategorieEnCours = New Categorie
        CategorieSource = CType(lvCategories.SelectedItem, Categorie)
        CategorieEnCours.CopyFrom(CategorieSource)

        'Si plus petit que 0
        Dim OrdreCategorie As Integer = CategorieEnCours.Ordre_affichage
        ' Orders are expected to run from 0 to Count-1. An item at order 0 cannot move up, since
        ' 0-1 < 0.
        If OrdreCategorie - 1 < 0 Then
            Exit Sub
        End If

        ' Swap step. If the selected item has order 3, the neighbour at order 2 becomes 3, and the
        ' selected item then becomes 2 below.
        For Each item In ListeCategoriesEnCours
            If item.Ordre_affichage = OrdreCategorie - 1 Then
                item.Ordre_affichage = OrdreCategorie
            End If
        Next

        Dim CodeCategorie = CategorieEnCours.Code_categorie
        CategorieEnCours.Ordre_affichage -= 1

        ' Applies the new order to the working item with the same code, which is the selected item
        ' itself.
        For Each elt In ListeCategoriesEnCours
            If elt.Code_categorie = CodeCategorie Then
                elt.CopyFrom(CategorieEnCours)
            End If
        Next
        ' Re-sorts only the displayed view by order. The bound list keeps its positions, so index
        ' alignment with the source list holds.
        Me.lvCategories.Items.SortDescriptions.Add(New SortDescription("Ordre_affichage", ListSortDirection.Ascending))

        ' Validate is shown only while the order differs from what was loaded. Moving an item back
        ' to its original place hides it again.
        If ModificationApportee() Then
            ucBandeauButtons.btnValider.Visibility = Windows.Visibility.Visible
        Else
            ucBandeauButtons.btnValider.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' deplace l'élément sélectionné vers le bas
    ''' </summary>
    Private Sub BtnDownClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnDownClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(lvCategories.SelectedItem) Then
            Exit Sub
        End If

        CategorieEnCours = New Categorie
        CategorieSource = CType(lvCategories.SelectedItem, Categorie)
        CategorieEnCours.CopyFrom(CategorieSource)

        'Si déjà en dernière position
        Dim OrdreCategorie As Integer = CategorieEnCours.Ordre_affichage
        ' With 5 items the last order is 4, and 4+1 > 4 stops the move.
        If OrdreCategorie + 1 > ListeCategoriesEnCours.Count - 1 Then
            Exit Sub
        End If

        ' Mirror of the up move: the neighbour below takes the selected item's order, then the
        ' selected item takes order+1.
        For Each item In ListeCategoriesEnCours
            If item.Ordre_affichage = OrdreCategorie + 1 Then
                item.Ordre_affichage = OrdreCategorie
            End If
        Next
        CategorieEnCours.Ordre_affichage += 1
        Dim CodeCategorie = CategorieEnCours.Code_categorie

        For Each elt In ListeCategoriesEnCours
            If elt.Code_categorie = CodeCategorie Then
                elt.CopyFrom(CategorieEnCours)
            End If
        Next
        Me.lvCategories.Items.SortDescriptions.Add(New SortDescription("Ordre_affichage", ListSortDirection.Ascending))

        If ModificationApportee() Then
            ucBandeauButtons.btnValider.Visibility = Windows.Visibility.Visible
        Else
            ucBandeauButtons.btnValider.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' enregistrer
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Enregistrer
        If EnregistrerModifications() Then
            ' After a successful save the source matches the working list, so the close handler
            ' finds no changes and navigates straight away.
            BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If
    End Sub

#End Region

End Class
