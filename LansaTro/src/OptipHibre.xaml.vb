' Code-behind for a WPF view that shows a ration's ingredient grid, a nutrient table worked out
' from the ingredients ticked in that grid, two graphs and an editable comment. Init must run
' before the control loads, because the Loaded handler and every other handler read the ration
' that Init stores. Ticking rows or the select-all box recalculates the nutrient table. Editing
' the comment shows the save button only while the text differs from the stored value. Closing
' with unsaved text asks whether to save first.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Reflection

Partial Public Class OptipHibre

#Region "Declarations Variables"

    ''' <summary>
    ''' Ration set by Init and shared by all handlers. It is dereferenced without a null check, so
    ''' it must be assigned before Loaded or any text change fires.
    ''' </summary>
    Private rationEnCours As Ration
    Private ParentPage As CalculRation

#End Region

#Region "Initialisations"

    ''' <summary>
    ''' Translates the form's texts and sets up the button band for closing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        TraduireForm(Me)
        ucBandeauButtons.InitFermer()
    End Sub

    ''' <summary>
    ''' Call once, right after construction. The grid must be bound before ChargerListeNutriments
    ''' runs, because that method reads the grid's items.
    ''' </summary>
    Public Sub Init(
                    ByVal page As CalculRation,
                    ByVal ration As Ration
                    )
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ParentPage = page
        rationEnCours = ration

        ' Setting Text raises TextChanged, which reads rationEnCours, so the ration has to be
        ' assigned on the line above first.
        txtCommentaire.Text = rationEnCours.Commentaire_optiphibre
        ' The box now matches the stored comment, so there is nothing to save.
        ucBandeauButtons.CacherBtnEnregistrer()

        'affichage du grid de saisie des ingrédients
        dgComposition.ItemsSource = rationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee

        'Chargement des particules de la ration
        ChargerListeNutriments()

    End Sub

#End Region

#Region "Boutons"

    Private Sub BtnEnregistrerClick(
                                     ByVal sender As System.Object,
                                     ByVal e As RoutedEventArgs
                                    ) Handles ucBandeauButtons.BtnEnregistrerClick

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Saving keeps the window open; only the close button closes it.
        EnregistrerModifications()

    End Sub

    Private Sub EnregistrerModifications()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Left keeps at most the first 250 characters, and shorter text is stored as it is.
        rationEnCours.Commentaire_optiphibre = Left(txtCommentaire.Text, 250)
        ucBandeauButtons.CacherBtnEnregistrer()

    End Sub

    ''' <summary>
    ''' A stored Nothing and an empty box count as unchanged. Otherwise IsEquals decides: stored
    ''' "abc" with box "abd" gives True, and stored Nothing with box "" gives False.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        If IsNothing(rationEnCours.Commentaire_optiphibre) And txtCommentaire.Text = "" Then
            Return False
        Else
            If Not IsEquals(txtCommentaire.Text, rationEnCours.Commentaire_optiphibre) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds one row for each listed nutrient. Each row holds the mean of that nutrient over the
    ''' ticked products, weighted by their MB quantities. If no product is ticked, the table is
    ''' hidden instead.
    ''' </summary>
    Private Sub ChargerListeNutriments()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim maListeProduits As List(Of ProduitCalcul) = New List(Of ProduitCalcul)
        ' Late-bound loop: each item must expose Etat.EstSelectionne.
        For Each i In dgComposition.ItemsSource
            If (i.Etat.EstSelectionne) Then
                maListeProduits.Add(i)
            End If
        Next

        If maListeProduits.Count > 0 Then

            dgTamisage.Visibility = Windows.Visibility.Visible

            Dim maListeNutrimentCalcul As List(Of NutrimentCalcul) = New List(Of NutrimentCalcul)

            'Récupération de la liste des particules autorisés
            Dim maListeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsByCodes((New Integer() {
                                                                                                          133,
                                                                                                          134,
                                                                                                          135,
                                                                                                          136
                                                                                                          }).ToList())

            Dim maMS_Totale As Single = 0
            Dim maMB_Totale As Single = 0
            ' Only the MB total serves as the divisor below.
            For Each produitCalcul As ProduitCalcul In maListeProduits
                maMS_Totale += produitCalcul.Quantite_MS
                maMB_Totale += produitCalcul.Quantite_MB
            Next

            For Each nutriment As Nutriment In maListeNutriments
                Dim newNutriment As NutrimentCalcul = New NutrimentCalcul
                newNutriment.NutrimentX = nutriment
                newNutriment.ValeurAffichage = 0
                For Each produitCalcul In maListeProduits
                    ' Gives Nothing when the ration has no value for this nutrient and product
                    ' pair. SingleOrDefault throws if there is more than one.
                    Dim nutrimentRationEnCoursMB_i = (From source In rationEnCours.ListeNutrimentsEnCours Where (source.Code_nutriment = nutriment.Code_nutriment And source.Code_produit = produitCalcul.Code_produit) Select source).SingleOrDefault
                    If Not IsNothing(nutrimentRationEnCoursMB_i) AndAlso Not IsNothing(newNutriment.ValeurAffichage) Then
                        ' Example: two products with MB 30 and 10 and values 2 and 6 give 2*30/40
                        ' + 6*10/40 = 1.5 + 1.5 = 3.
                        newNutriment.ValeurAffichage += (nutrimentRationEnCoursMB_i.ValeurMB * produitCalcul.Quantite_MB) / maMB_Totale
                    Else
                        ' A single missing value blanks the row. The IsNothing check above then
                        ' keeps it Nothing for the remaining products.
                        newNutriment.ValeurAffichage = Nothing
                    End If
                Next
                maListeNutrimentCalcul.Add(newNutriment)
            Next

            dgTamisage.ItemsSource = maListeNutrimentCalcul

        Else

            dgTamisage.Visibility = Windows.Visibility.Collapsed

        End If


    End Sub

    ''' <summary>
    ''' Yes saves and closes, Cancel keeps the window open, and No closes without saving. The
    ''' control's Parent is cast to a Window to close it.
    ''' </summary>
    Private Sub BtnFermerClick(
                               ByVal sender As System.Object,
                               ByVal e As RoutedEventArgs
                              ) Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            Dim varMessageBoxResult As Integer = MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
            If varMessageBoxResult = MessageBoxResult.Yes Then
                EnregistrerModifications()
                Dim fenetre As Window = Me.Parent
                fenetre.Close()
            ElseIf varMessageBoxResult = MessageBoxResult.Cancel Then
                Exit Sub
            Else
                Dim fenetre As Window = Me.Parent
                fenetre.Close()
            End If
        Else
            Dim fenetre As Window = Me.Parent
            fenetre.Close()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Each graph call returns whether it has something to show. The particle graph hides together
    ''' with its title. For the pilot graph, only its title is toggled.
    ''' </summary>
    Private Sub OptipHibreLoaded(
                                 ByVal sender As System.Object,
                                 ByVal e As RoutedEventArgs
                                ) Handles Me.Loaded

        If grapheTailleDesParticules.Init(rationEnCours) Then
            grapheTailleDesParticules.Visibility = Windows.Visibility.Visible
            txtTitreTailleParticules.Visibility = Windows.Visibility.Visible
        Else
            grapheTailleDesParticules.Visibility = Windows.Visibility.Collapsed
            txtTitreTailleParticules.Visibility = Windows.Visibility.Collapsed
        End If

        If grapheOptipHibre.Rafraichit(rationEnCours) Then
            txtTitrePilotage.Visibility = Windows.Visibility.Visible
        Else
            txtTitrePilotage.Visibility = Windows.Visibility.Collapsed
        End If


    End Sub

    ''' <summary>
    ''' Handler for a row's checkbox. Select-all stays ticked only if every row is ticked, and an
    ''' empty grid leaves it ticked. The table is then recalculated.
    ''' </summary>
    Private Sub ChoisirCheck(
                             ByVal sender As System.Object,
                             ByVal e As RoutedEventArgs
                            )

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        chkSelectAll.IsChecked = True
        For Each i As ProduitCalcul In dgComposition.ItemsSource
            If i.Etat.EstSelectionne = False Then
                chkSelectAll.IsChecked = False
                Exit For
            End If
        Next
        ChargerListeNutriments()

    End Sub

    ''' <summary>
    ''' Applies the select-all state to every row. Any state other than True, including
    ''' indeterminate, unticks them all.
    ''' </summary>
    Private Sub SelectAll(
                          ByVal sender As System.Object,
                          ByVal e As RoutedEventArgs
                         )

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If chkSelectAll.IsChecked = True Then
            'cocher ou décocher
            For Each ingredient As ProduitCalcul In dgComposition.ItemsSource
                ingredient.Etat.EstSelectionne = True
            Next
        Else
            For Each ingredient As ProduitCalcul In dgComposition.ItemsSource
                ingredient.Etat.EstSelectionne = False
            Next
        End If
        ChargerListeNutriments()

    End Sub

#Region "Coloration Boutons"

    ''' <summary>
    ''' The help cursor shows while the mouse is over either graph, where a right-click opens the
    ''' matching help.
    ''' </summary>
    Private Sub AppuisMouseEnter(
                             ByVal sender As Object,
                             ByVal e As System.Windows.Input.MouseEventArgs
                            ) Handles grapheTailleDesParticules.MouseEnter,
                                      grapheOptipHibre.MouseEnter
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    Private Sub AppuisMouseLeave(
                                 ByVal sender As Object,
                                 ByVal e As System.Windows.Input.MouseEventArgs
                                ) Handles grapheTailleDesParticules.MouseLeave,
                                          grapheOptipHibre.MouseLeave
        ' Clearing the override restores each element's own cursor.
        Mouse.OverrideCursor = Nothing
    End Sub

#End Region

    Private Sub GrapheTailleDesParticulesMouseRightButtonDown(
                                                             ByVal sender As System.Object,
                                                             ByVal e As Windows.Input.MouseButtonEventArgs
                                                            ) Handles grapheTailleDesParticules.MouseRightButtonDown

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Passes the ration's ProductionX and its AtelierX, with 0 and Nothing for the last two
        ' arguments.
        AfficheAppui(Appuis.TailleParticules, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)

    End Sub

    Private Sub GrapheOptipHibreMouseRightButtonDown(
                                                     ByVal sender As System.Object,
                                                     ByVal e As Windows.Input.MouseButtonEventArgs
                                                    ) Handles grapheOptipHibre.MouseRightButtonDown

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Same call as the particle graph, but with the OptipHibre entry.
        AfficheAppui(Appuis.OptipHibre, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Runs on every keystroke, and also when Init fills the box, so the save button always follows
    ''' ModificationApportee.
    ''' </summary>
    Private Sub TxtCommentaireTextChanged(
                                         ByVal sender As System.Object,
                                         ByVal e As System.Windows.Controls.TextChangedEventArgs
                                        ) Handles txtCommentaire.TextChanged

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub
End Class
