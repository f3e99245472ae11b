Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LansaTro.BasesDeDonneesLocales

Partial Public Class ModelesImpression
    Inherits System.Windows.Controls.Page

#Region "   METHODES EVENEMENTIELLES AUTRES"

    ''' <summary>
    ''' Gestion du bouton de copie d'un modèle existant
    ''' </summary>
    Private Sub BtnCopierModeleClick(sender As Object, e As RoutedEventArgs) Handles btnCopierModele.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' With no source type chosen, there is nothing to list, so the grey overlay and the
        ' copy panel are not shown.
        If cboCopieModele.SelectedItem = "" Then
            Exit Sub
        End If

        ' Activer le voile gris
        UnenabledBorder1.Visibility = Visibility.Visible

        ' The cases compare against translated labels, so the combo items must be the same
        ' translated strings; if none matches, no list is loaded but the panel is still shown.
        Select Case cboCopieModele.SelectedItem
            Case TraitementChaines.Traduire("Modèle éleveur")
                ' Afficher l'écran de copie de modèle pour lequel il est alors possible de choisir 
                ' un modèle puis de valider cette action en cliquant sur le bouton "Suivant"
                optCopieModeleExistant.ChargerListeModele(Declarations.Location.ELEVEUR)

            ' The client choice loads the REGIONAL list.
            Case TraitementChaines.Traduire("Modèle client")
                ' Afficher l'écran de copie de modèle pour lequel il est alors possible de choisir 
                ' un modèle puis de valider cette action en cliquant sur le bouton "Suivant"
                optCopieModeleExistant.ChargerListeModele(Declarations.Location.REGIONAL)

            Case TraitementChaines.Traduire("Modèle national")
                ' Afficher l'écran de copie de modèle pour lequel il est alors possible de choisir 
                ' un modèle puis de valider cette action en cliquant sur le bouton "Suivant"
                optCopieModeleExistant.ChargerListeModele(Declarations.Location.NATIONAL)
        End Select

        optCopieModeleExistant.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Fermeture de l'icône avant validation (clic sur la croix ou sur la zone grisée)
    ''' </summary>
    Private Sub OptCopieModeleExistantFermer(sender As Object, e As EventArgs) Handles optCopieModeleExistant.Fermer

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Masquer l'icône de copie de modèle
        optCopieModeleExistant.Visibility = Visibility.Collapsed

        ' Désactiver le voile gris
        UnenabledBorder1.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Valider le choix du modèle à copier
    ''' </summary>
    Private Sub OptCopieModeleExistantValider(sender As Object, e As EventArgs) Handles optCopieModeleExistant.Valider

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Tester si un modèle a bien été choisi
        If IsNothing(optCopieModeleExistant.ModeleCopieEnCours) Then
            ' The panel and the grey overlay stay open so that a template can still be chosen.
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Choisissez le modèle !"), MsgBoxStyle.OkOnly)
            Exit Sub
        End If

        ' Masquer l'icône de copie de modèle
        optCopieModeleExistant.Visibility = Visibility.Collapsed

        ' Désactiver le voile gris
        UnenabledBorder1.Visibility = Visibility.Collapsed

        CopierModeleExistant(optCopieModeleExistant.ModeleCopieEnCours,
                             optCopieModeleExistant.typeModeleCopie)

    End Sub

    ''' <summary>
    ''' Copier un modèle existant
    ''' </summary>
    Public Sub CopierModeleExistant(modeleCopie As Object, typeModeleCopie As Declarations.Location)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Mettre le curseur de la souris en mode "occupé"
        Mouse.OverrideCursor = Cursors.Wait

        ' Modifier les propriétés du nouveau modèle
        For Each p As PropertyInfo In modeleCopie.GetType.GetProperties

            ' Each property is copied on its own, so one that throws while being read or
            ' written is skipped and keeps its previous value on ModeleSource, without
            ' stopping the rest of the copy.
            Try
                ' Récupérer la propriété du modèle source
                Dim pSource As PropertyInfo = ModeleSource.GetType.GetProperty(p.Name)

                ' Si la propriété est bien trouvée
                If Not IsNothing(pSource) Then

                    ' Remplacer la propriété du modèle par la même du nouveau modèle issue de la copie
                    If LCase(p.Name) <> "nom" And Not LCase(p.Name).Contains("code_modele") Then
                        ' Properties are matched by name only, so a property of the copied
                        ' template with no same-named property on ModeleSource is ignored.
                        pSource.SetValue(ModeleSource, p.GetValue(modeleCopie, Nothing), Nothing)
                    End If
                End If
            Catch ex As Exception
            End Try

        Next

        ' Corriger les codes d'où vient le modèle
        Select Case EcranModeleEnCours

            ' The ownership codes follow the screen being edited, not the type of the copied
            ' template, so a national template copied from the farmer screen becomes a local
            ' farmer template.
            Case Declarations.Location.ELEVEUR
                ModeleSource.Code_user = Declarations.CODE_TECHNICIEN_BASE
                ModeleSource.Code_region_user = Declarations.CODE_REGION_BASE

            Case Declarations.Location.REGIONAL
                ModeleSource.Code_region = Declarations.CODE_REGION_BASE

            Case Declarations.Location.NATIONAL
                ModeleSource.Code_pays = Declarations.CODE_PAYS_BASE

        End Select

        ' CopyFrom overwrites the name as well, so the name typed for the new template is
        ' saved here and put back right after.
        Dim nomSource As String = ModeleEnCours.Nom

        ' Copier le modèle source dans le modèle en cours
        ModeleEnCours.CopyFrom(ModeleSource)

        ' Remettre le nom du nouveau modèle
        ModeleEnCours.Nom = nomSource

        ' Rebinding makes the form show the values just copied into ModeleEnCours.
        DataContext = ModeleEnCours

        ' Au lieu d'une initialisation depuis le poste client à partir de BDD locales
        ' faire une initialisation avec les données issues du modèle copie
        InitialiserModele(modeleCopie, typeModeleCopie)


        ' Charger la liste déroulante des champs libres
        ChargerListeChampsLibres()

        ' Charger la liste déroulante des assolements
        ChargerListeAssolements()

        ' Créer et charger les caractéristiques du modèle
        Ouvrir(modeleCopie, typeModeleCopie)

        ' Mettre le focus sur le nom
        txtNom.Focus()

        ' Désactiver le voile gris
        UnenabledBorder1.Visibility = Visibility.Collapsed

        ' Remettre le curseur de la souris en mode "normal"
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' SelectedItem is the first selected template; it names the single item in the message
        ' and is used by SupprimerModele.
        ModeleSource = lvModeles.SelectedItem

        Dim msg As String

        ' Any count other than one, including zero, takes the multi-item message.
        If lvModeles.SelectedItems.Count = 1 Then
            ' Suppression d'un seul item
            msg = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") + vbNewLine + vbNewLine & ModeleSource.Nom
        Else
            ' Suppression de plusieurs items
            msg = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?") + vbNewLine + vbNewLine

            ' The cast type must match the items the list holds on each screen (Modele,
            ' ModeleRegional or ModeleNational), or the cast fails while listing the names.
            Select Case EcranModeleEnCours

                Case Declarations.Location.ELEVEUR
                    ' Each name is added on its own line after the question; for example, two
                    ' selected templates give the question, a blank line, then one line per
                    ' name.
                    msg = lvModeles.SelectedItems.Cast(Of Modele).Aggregate(msg, Function(current, item) current + item.Nom + vbNewLine)

                Case Declarations.Location.REGIONAL
                    msg = lvModeles.SelectedItems.Cast(Of ModeleRegional).Aggregate(msg, Function(current, item) current + item.Nom + vbNewLine)

                Case Declarations.Location.NATIONAL
                    msg = lvModeles.SelectedItems.Cast(Of ModeleNational).Aggregate(msg, Function(current, item) current + item.Nom + vbNewLine)

            End Select

        End If

        ' Message de confirmation
        Dim reponse As Integer = FunctionsApplication.MsgBox(msg, MsgBoxStyle.YesNo)

        If reponse = MsgBoxResult.Yes Then

            ' Supprimer le modèle
            SupprimerModele()

            ' Remonter à la liste des modèles
            If EcranEnCours = Declarations.EtatEcran.MODIFICATION Then
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            End If

            ' Recharger la liste des modèles
            ChargerListeElement()

            ' Clearing the binding keeps the form from showing the deleted template.
            DataContext = Nothing

        End If

    End Sub

    Private Sub CmbRationPage1SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRation_Page1.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Index 1 is the only choice that shows the level combo; any other index, including -1
        ' with no selection, hides it.
        If cboRation_Page1.SelectedIndex = 1 Then
            cboNiveau_Page1.Visibility = Visibility.Visible
        Else
            cboNiveau_Page1.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CmbRationPage2SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRation_Page2.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If cboRation_Page2.SelectedIndex = 1 Then
            cboNiveau_Page2.Visibility = Visibility.Visible
        Else
            cboNiveau_Page2.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CmbRationPage3SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRation_Page3.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If cboRation_Page3.SelectedIndex = 1 Then
            cboNiveau_Page3.Visibility = Visibility.Visible
        Else
            cboNiveau_Page3.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The data printed on each page, as the printing reads it: the ration (step 4.5) or the
    ''' complementation step at one of its levels (NIVEAU_CI of the ticked productions).
    ''' </summary>
    Private Sub ChargerListeNiveauCI()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim etapes = {Declarations.CodesEtapesCalcul.etape45, Declarations.CodesEtapesCalcul.etape8}.Select(Function(c) New KeyValuePair(Of Integer, String)(c, GestionDonnees.RenvoieNom(CInt(c), "ETAPE_CALCUL"))).ToList
        Dim productions = If(ProductionEnCours, New List(Of Production)).Where(Function(p) p.Etat.EstSelectionne).Select(Function(p) p.Code_production).ToList
        Dim niveaux = db.NiveauCI.Where(Function(n) n.Code_etape_calcul = Declarations.CodesEtapesCalcul.etape8 AndAlso productions.Contains(n.Code_production)).OrderBy(Function(n) n.Code_production).ThenBy(Function(n) n.Ordre_affichage).ToList
        For Each cbo In {cboRation_Page1, cboRation_Page2, cboRation_Page3}
            cbo.DisplayMemberPath = "Value"
            cbo.SelectedValuePath = "Key"
            cbo.ItemsSource = etapes
        Next
        For Each cbo In {cboNiveau_Page1, cboNiveau_Page2, cboNiveau_Page3}
            cbo.DisplayMemberPath = "Valeur"
            cbo.SelectedValuePath = "Code_niveau_CI"
            cbo.ItemsSource = niveaux
        Next
    End Sub

    ''' <summary>Shows the template's choice for each page.</summary>
    Private Sub ChargerRation()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If IsNothing(ModeleEnCours) Then Exit Sub
        For Each page In {Tuple.Create(cboRation_Page1, cboNiveau_Page1, ModeleEnCours.Code_etape_page1, ModeleEnCours.Code_niveau_CI_page1),
                          Tuple.Create(cboRation_Page2, cboNiveau_Page2, ModeleEnCours.Code_etape_page2, ModeleEnCours.Code_niveau_CI_page2),
                          Tuple.Create(cboRation_Page3, cboNiveau_Page3, ModeleEnCours.Code_etape_page3, ModeleEnCours.Code_niveau_CI_page3)}
            If Not IsNothing(page.Item3) Then page.Item1.SelectedValue = CInt(page.Item3)
            If Not IsNothing(page.Item4) Then page.Item2.SelectedValue = CInt(page.Item4)
        Next
    End Sub

    ''' <summary>Writes each page's choice into the template; a level only goes with the complementation step.</summary>
    Private Sub SauvegarderRation()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If IsNothing(ModeleEnCours) Then Exit Sub
        ModeleEnCours.Code_etape_page1 = cboRation_Page1.SelectedValue
        ModeleEnCours.Code_etape_page2 = cboRation_Page2.SelectedValue
        ModeleEnCours.Code_etape_page3 = cboRation_Page3.SelectedValue
        ModeleEnCours.Code_niveau_CI_page1 = If(cboRation_Page1.SelectedIndex = 1, cboNiveau_Page1.SelectedValue, Nothing)
        ModeleEnCours.Code_niveau_CI_page2 = If(cboRation_Page2.SelectedIndex = 1, cboNiveau_Page2.SelectedValue, Nothing)
        ModeleEnCours.Code_niveau_CI_page3 = If(cboRation_Page3.SelectedIndex = 1, cboNiveau_Page3.SelectedValue, Nothing)
    End Sub

    Private Sub ChkImageFondClick(sender As Object, e As RoutedEventArgs) Handles chkImageFond.Click
        MiseAJoursImageFond()
    End Sub

    Private Sub MiseAJoursImageFond()
        If chkImageFond.IsChecked Then
            imageFond1.Visibility = Visibility.Visible
            imageFond2.Visibility = Visibility.Visible
            imageFond3.Visibility = Visibility.Visible
        Else
            imageFond1.Visibility = Visibility.Collapsed
            imageFond2.Visibility = Visibility.Collapsed
            imageFond3.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Both Checked and Unchecked reload the list, so it always matches the state of the
    ''' checkbox.
    ''' </summary>
    Private Sub ChkObsoleteChecked(sender As Object, e As RoutedEventArgs) Handles chkObsolete.Checked, chkObsolete.Unchecked
        ChargerListeElement()
    End Sub

#End Region

    ''' <summary>The templates of this version hold no free fields: there is no list to load.</summary>
    Private Sub ChargerListeChampsLibres()
    End Sub

    ''' <summary>The templates of this version hold no crop rotations: there is no list to load.</summary>
    Private Sub ChargerListeAssolements()
    End Sub

End Class
