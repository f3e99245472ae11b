' Shows the breeders returned by EleveurViewModel.GetListeEleveursSansGescom in a grid where their
' Code_gescom, Siret and Ede codes are edited. Each committed cell is cut to 15 characters and
' written through DB at once. A clone of the list taken at load is the reference copy:
' ModificationApportee compares against it by index, and RecupererSources copies its values back
' and submits again. Closing or validating first requires all three codes on every row. The
' sauvegarde flag, set by validation or by a Yes answer, decides whether the Unloaded handler
' restores the original values.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Reflection

Class EleveursGescom

    '==========================================================================================================================================================================
    ' Objet    : Init page PageEleveursGescom
    ' Retour   : NA
    '==========================================================================================================================================================================
    Public Sub New()

        InitializeComponent()
        ' Sets up the shared button strip with Valider and Fermer, whose clicks reach
        ' BtnValiderClick and BtnFermerClick.
        ucBandeauButtons.InitValiderFermer()

        ' Loading in the constructor fills both lists before any handler that walks them by index
        ' can run.
        ChargerListeEleveur()

    End Sub

    '==========================================================================================================================================================================
    ' Objet    : chargerListeEleveurs
    ' Retour   : null
    '==========================================================================================================================================================================
    Public Sub ChargerListeEleveur()

        ' listeEleveursEnCours is the list bound to the grid, so edits land in its objects. The
        ' clone keeps the values as loaded. Every later comparison or restore pairs entry i of one
        ' list with entry i of the other, so both lists must keep the same count and order.
        listeEleveursEnCours = EleveurViewModel.GetListeEleveursSansGescom
        listeEleveursSource = FunctionsApplication.CloneListe(listeEleveursEnCours)

        dgEleveurs.ItemsSource = listeEleveursEnCours

    End Sub

    '==========================================================================================================================================================================
    ' Objet    : btnFermerClick : Evènement "Fermer" du bandeau de boutons (Fermer la page)
    ' Retour   : NA
    '==========================================================================================================================================================================
    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' An incomplete row blocks closing entirely, even when the user would discard the changes.
        If Not ValiderCodes() Then Return

        ' With no differing code the page closes without asking and without setting sauvegarde, so
        ' Unloaded still runs RecupererSources and rewrites identical values.
        If ModificationApportee() Then
            '@TRADUCTION
            Select Case MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                Case MessageBoxResult.Yes
                    ' on sauvegarde ces modifications
                    sauvegarde = True
                Case MessageBoxResult.Cancel
                    ' on ne fait rien (donc on renvoit vers la page d'origine)
                    Return
                Case Else
                    ' on récupère les valeurs d'origine
                    RecupererSources()
            End Select
        End If

        ' Hosted in a window, the page closes that window; otherwise it navigates to the empty
        ' page given by GestionInterfaces.
        If Not IsNothing(Parent) Then
            Dim monParent As Window = CType(Parent, Window)
            monParent.Close()
        Else
            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If

    End Sub

    '==========================================================================================================================================================================
    ' Objet    : ValiderCodes : vérifie si les codes saisis sont corrects et cohérents, avec la case '[Canope]'
    ' Retour   : NA
    '==========================================================================================================================================================================
    Private Function ValiderCodes() As Boolean

        Dim erreur_code_gescom As Boolean = False
        Dim erreur_code_siret As Boolean = False
        Dim erreur_code_ede As Boolean = False

        ' The scan stops at the first row missing any code, so at most one message is shown: the
        ' first missing code of that row, in the order Code_gescom, Siret, Ede. For example, a row
        ' with Code_gescom "A1", Siret "" and Ede "" yields only the SIRET message.
        For Each eleveurCourant As Eleveur In listeEleveursEnCours

            ' Nothing and "" both count as missing, while a code made only of spaces passes.
            If IsNothing(eleveurCourant.Code_gescom) OrElse eleveurCourant.Code_gescom = "" Then
                erreur_code_gescom = True
                Exit For
            End If

            If IsNothing(eleveurCourant.Siret) OrElse eleveurCourant.Siret = "" Then
                erreur_code_siret = True
                Exit For
            End If

            If IsNothing(eleveurCourant.Ede) OrElse eleveurCourant.Ede = "" Then
                erreur_code_ede = True
                Exit For
            End If

        Next

        '@TRADUCTION
        If erreur_code_gescom Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Si vous cochez la case '" & Eleveur.NomCanope & "', alors il faut indiquer le code GESCOM !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        '@TRADUCTION
        If erreur_code_siret Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Si vous cochez la case '" & Eleveur.NomCanope & "', alors il faut indiquer le code SIRET !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        '@TRADUCTION
        If erreur_code_ede Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Si vous cochez la case '" & Eleveur.NomCanope & "', alors il faut indiquer le code EDE !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        Return True

    End Function

    '==========================================================================================================================================================================
    ' Objet    : ModificationApportee : retourne True si l'utilisateur à réalisé des modifications dans l'affichage de la grid
    ' Retour   : NA
    '==========================================================================================================================================================================
    Private Function ModificationApportee() As Boolean

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim Modif_apportee As Boolean = False

        ' Walks the working list's count and reads the source at the same index.
        For i As Integer = 0 To listeEleveursEnCours.Count - 1

            ' Only these three codes are compared, so a change to any other Eleveur field does not
            ' count as a modification. The first differing row returns True at once.
            If Not FunctionsApplication.IsEquals(listeEleveursEnCours(i).Code_gescom, listeEleveursSource(i).Code_gescom) Or _
                Not FunctionsApplication.IsEquals(listeEleveursEnCours(i).Siret, listeEleveursSource(i).Siret) Or _
                Not FunctionsApplication.IsEquals(listeEleveursEnCours(i).Ede, listeEleveursSource(i).Ede) Then

                Return True


            End If

        Next

        Return False

    End Function


    '==========================================================================================================================================================================
    ' Objet    : btnValiderClick : Bouton de validation
    ' Retour   : NA
    '==========================================================================================================================================================================
    Private Sub BtnValiderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If Not ValiderCodes() Then Return

        ' With sauvegarde True, the Unloaded handler leaves the edited values in place.
        sauvegarde = True

        If Not IsNothing(Parent) Then
            Dim monParent As Window = CType(Parent, Window)
            monParent.Close()
        Else
            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If

    End Sub

    '==========================================================================================================================================================================
    ' Objet    : recupererSources
    ' Retour   : NA
    ' Commentaire: rétablit la liste actuelle des éleveurs à partir de la liste source
    '==========================================================================================================================================================================
    Private Sub RecupererSources()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try

            ' Overwrites the properties of the same objects the grid shows rather than replacing
            ' the list, then persists the restored values with DB.SubmitChanges. Any exception is
            ' only logged, so the caller goes on closing even if the restore failed.
            For i As Integer = 0 To listeEleveursEnCours.Count - 1
                listeEleveursEnCours(i).Code_gescom = listeEleveursSource(i).Code_gescom
                listeEleveursEnCours(i).Siret = listeEleveursSource(i).Siret
                listeEleveursEnCours(i).Ede = listeEleveursSource(i).Ede
            Next

            DB.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

    '==========================================================================================================================================================================
    ' Objet    : dgEleveursCellEditEnding : Fin d'édition des codes des éleveurs
    ' Retour   : NA
    ' Commentaire: tronque les codes à 15 caractères et enregistre
    '==========================================================================================================================================================================
    Private Sub DgEleveursCellEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgEleveurs.CellEditEnding

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try

            Dim eleveurEdite As Eleveur = CType(e.EditingElement.DataContext, Eleveur)
            ' On commit, the text box binding is pushed to the Eleveur first, because
            ' CellEditEnding fires before the grid updates the source itself. Without this step,
            ' the truncation and save below would see the old value. On cancel the source is not
            ' updated, yet the truncation and SubmitChanges still run.
            If e.EditAction = DataGridEditAction.Commit AndAlso TypeOf e.EditingElement Is TextBox Then CType(e.EditingElement, TextBox).GetBindingExpression(TextBox.TextProperty).UpdateSource()
            ' A 17-character value becomes its first 15 characters, while values of 15 or fewer
            ' and Nothing are left alone. All three fields are checked whichever cell was edited.
            If Not IsNothing(eleveurEdite.Code_gescom) AndAlso eleveurEdite.Code_gescom.Length > 15 Then eleveurEdite.Code_gescom = Left(eleveurEdite.Code_gescom, 15)
            If Not IsNothing(eleveurEdite.Siret) AndAlso eleveurEdite.Siret.Length > 15 Then eleveurEdite.Siret = Left(eleveurEdite.Siret, 15)
            If Not IsNothing(eleveurEdite.Ede) AndAlso eleveurEdite.Ede.Length > 15 Then eleveurEdite.Ede = Left(eleveurEdite.Ede, 15)

            ' Each committed cell is saved immediately, which is why leaving without saving needs
            ' RecupererSources to undo it.
            DB.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

    '==========================================================================================================================================================================
    ' Objet    : dgRationMouseDoubleClick : sélection de la ligne pour modifier les paramètres
    ' Retour   : NA
    '==========================================================================================================================================================================
    Private Sub DgRationMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgEleveurs.MouseDoubleClick

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If Not IsNothing(dgEleveurs.SelectedItem) Then
            ' Takes the visual parent of the clicked element and opens the dialog only when it is
            ' a ContentPresenter. Double-clicks whose target has any other parent are ignored.
            Dim element As DependencyObject = VisualTreeHelper.GetParent(CType(e.OriginalSource, DependencyObject))
            If TypeOf element Is ContentPresenter Then
                Dim page As New Param_Eleveur

                ' The breeder is fetched again from EleveurViewModel by its Code_eleveur instead
                ' of passing the grid row, and Param_Eleveur receives this page through Init.
                Dim eleveurSelectionne As Eleveur = EleveurViewModel.GetElementByCode(CType(dgEleveurs.SelectedItem, Eleveur).Code_eleveur, -1, -1)
                page.Init(Me, eleveurSelectionne)
                Dim fenetre As New WindowVide
                ' The dialog is owned by the hosting window, and ShowDialog blocks until it
                ' closes.
                fenetre.Owner = CType(Parent, Window)
                fenetre.Content = page
                fenetre.ShowDialog()

            End If
        End If

    End Sub

    Private Sub EleveursGescom_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Unless Valider or a Yes answer set sauvegarde, leaving the page by any route rolls the
        ' edited codes back to the clone.
        If Not sauvegarde Then RecupererSources()
    End Sub

    ''' <summary>
    ''' Grid-bound working list; its Eleveur objects are the ones edited and saved.
    ''' </summary>
    Private listeEleveursEnCours As List(Of Eleveur)
    ''' <summary>
    ''' Copy made at load by CloneListe, read only for comparison and restore.
    ''' </summary>
    Private listeEleveursSource As List(Of Eleveur)
    ''' <summary>
    ''' Set by validation or a Yes answer, and read when the page unloads.
    ''' </summary>
    Private sauvegarde As Boolean = False

End Class
