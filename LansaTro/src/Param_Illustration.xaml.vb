Imports System.Data.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Media.Imaging

Public Class Param_Illustration

    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Edit copy bound to the form. Saves copy it into IllustrationSource.
    ''' </summary>
    Private IllustrationEnCours As Illustration
    ''' <summary>
    ''' Object written by saves: a new object in AJOUT, the db entity in MODIFICATION. It is also
    ''' the reference for ModificationApportee.
    ''' </summary>
    Private IllustrationSource As Illustration
    ''' <summary>
    ''' Set only by Init. When not Nothing, Fermer closes the hosting Window.
    ''' </summary>
    Private ParentPage As Object

    '-------------------------
    'Constructeur
    '
    '-------------------------
    Public Sub New()

        InitializeComponent()

        TraduireForm(Me)
        ucBandeauButtons.InitParametrage()

        ' Gives the edit copy an object before any button is used, since the handlers and the
        ' bindings read it.
        IllustrationEnCours = New Illustration

        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)

        MiseAJourAffichageBoutonAction()

        ChargerListeElement()

    End Sub

    '----------------------------------------------
    'initialisation de la page depuis une page parent
    '
    '----------------------------------------------
    Public Sub Init(page As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ParentPage = page
        ' Opening from a parent page goes straight to the add screen. A non-Nothing ParentPage
        ' makes Fermer close the hosting Window instead of returning to the list.
        BtnAjouterClick(ucBandeauButtons, New RoutedEventArgs)

    End Sub

    '---------------------------------------------
    'chargement de a liste des elements a afficher
    '
    '---------------------------------------------
    Private Sub ChargerListeElement()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        
        Try
            ' The query is deferred and runs when the ListView enumerates it. Reassigning
            ' ItemsSource on each call is what refreshes the list from db.
            Dim reqIllustration = From ill In db.Illustration _
                                  Select ill _
                                  Order By ill.Nom

            lvIllustration.ItemsSource = reqIllustration

        Catch ep As Exception
            MsgBox(ep.Message)
            Call EcritLog(Me.GetType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ep.Message)
        End Try
    End Sub

    '--------------------------------------------------------------
    'active la saisie au niveau de l'écran de modification et d'ajout
    '
    '--------------------------------------------------------------
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        
        txtNom.IsEnabled = boolAction

    End Sub

    '----------------------------------------------------
    'creation d'un nouvel illustration dans la base de données
    '
    '-----------------------------------------------------
    Private Function AjouterIllustration() As Boolean

        ' Returns False without touching db when Valider fails. The code is set before the copy so
        ' that IllustrationSource is inserted with it. Statut is 1 for an insert and 2 for an
        ' update.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'validation des données saisies
        If IllustrationEnCours.Valider(EcranEnCours) Then

            'positionnement du code
            IllustrationEnCours.SetCodeIllustration()

            'on change le statut
            IllustrationEnCours.Statut = 1

            'On copie les données en cours dans l'objet "source
            IllustrationSource.CopyFrom(IllustrationEnCours)

            'on effectue l'ajout
            db.Illustration.InsertOnSubmit(IllustrationSource)

            'mise à jour de la base
            Try
                ' If the submit fails, the pending insert is discarded so a later SubmitChanges
                ' does not retry it. The function then returns False and the add screen stays
                ' open.
                db.SubmitChanges()
                Return True
            Catch ep As Exception
                MsgBox(ep.Message)
                Call EcritLog(Me.GetType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ep.Message)
                'on annule l'ajout qui n'a pas pu se faire auprès de la base
                DiscardInsertsAndDeletes()
            End Try
        End If

        Return False

    End Function

    '--------------------------------------------------------------
    'mise à jour de a base pour l'element en cours à partir des données saisies
    '
    '----------------------------------------------------------------
    Private Function ModifierIllustration() As Boolean

        ' This relies on IllustrationSource being the entity loaded in BtnModifierClick or the one
        ' inserted by AjouterIllustration. Otherwise the copy below is not tracked as a change.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'validation des données saisies()
        If IllustrationEnCours.Valider(EcranEnCours) Then

            'on change le statut
            IllustrationEnCours.Statut = 2

            'On copie les données en cours dans l'objet source
            IllustrationSource.CopyFrom(IllustrationEnCours)
            Try
                'mise à jour de la base
                db.SubmitChanges()
                Return True
            Catch ep As Exception
                MsgBox(ep.Message)
                Call EcritLog(Me.GetType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ep.Message)
                'on annule la modification qui n'a pas pu se faire auprés de la base                
                DiscardUpdates()
            End Try
        End If

        Return False

    End Function

    '------------------------------------
    'suppression de l'element selectionné
    '
    '------------------------------------
    Private Sub SupprimerIllustration()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
       
        Dim nbBouton As String = ""
        Dim nbLogo As String = ""
        Dim Message_nbBouton As String = ""
        Dim Message_nbIndicateur As String = ""
        Dim Message_nbLogo As String = ""
        Dim strMessage As String

        Try
            For Each uneIllustration As Illustration In lvIllustration.SelectedItems
                'enregistrer l'enregistrement dans IllustratonencourS
                IllustrationEnCours.CopyFrom(uneIllustration)

                'pas de suppression de l'illustration s'un indicateur la référence
                nbBouton = (From idic As Indicateur In db.Indicateur Where idic.Code_illustration = IllustrationEnCours.Code_illustration).Count
                ' An illustration is deleted only when no Indicateur and no Logo references its
                ' code. The Logo count is queried only once the Indicateur count is zero.
                If nbBouton = 0 Then
                    'pas de suppression de l'illustration s'un logo la référence
                    nbBouton = (From listeLogo As Logo In db.Logo Where listeLogo.Code_illustration = IllustrationEnCours.Code_illustration).Count
                    If nbBouton = 0 Then
                        ' DeleteOnSubmit only marks the row, so SelectedItems does not change
                        ' while it is enumerated. The caller reloads the list afterwards.
                        db.Illustration.DeleteOnSubmit(uneIllustration)
                    Else
                        Message_nbLogo = Message_nbLogo & uneIllustration.Nom & vbNewLine
                    End If
                Else
                    Message_nbIndicateur = Message_nbIndicateur & uneIllustration.Nom & vbNewLine
                End If
            Next

            If Message_nbBouton <> "" Or Message_nbIndicateur <> "" Or Message_nbLogo <> "" Or nbLogo <> "" Then
                strMessage = ""
                If Message_nbBouton <> "" Then
                    strMessage = Traduire("Impossible de supprimer illustrations : ") & vbNewLine & nbBouton & Message_nbBouton & vbNewLine & Traduire("un bouton au moins en fait partie !")
                End If
                If Message_nbIndicateur <> "" Then
                    strMessage = strMessage & Traduire("Impossible de supprimer illustrations : ") & vbNewLine & Message_nbIndicateur & vbNewLine & Traduire("un indicateur au moins en fait partie !") & vbNewLine
                End If
                If Message_nbLogo <> "" Then
                    strMessage = strMessage & Traduire("Impossible de supprimer illustrations : ") & vbNewLine & Message_nbLogo & vbNewLine & Traduire("un logo au moins en fait partie !")
                End If
                MsgBox(strMessage)
            End If

            ' This runs even when some illustrations were refused, so the unreferenced ones in the
            ' selection are still deleted.
            db.SubmitChanges()
            
        Catch ep As Exception
            MsgBox(ep.Message)
            Call EcritLog(Me.GetType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ep.Message)
            'on annule la suppression qui n'a pas pu se faire auprès de la base
            DiscardInsertsAndDeletes()
        End Try

    End Sub

    '-------------------------------------------
    'sauvegarde des modifications dans la base
    'En retour, Vrai si la sauvegarde à pu s'effectuer
    '------------------------------------------
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'selon l action passée en paramètre on applique la fonction adaptée pour mettre à jour la base
        Select Case EcranEnCours
            Case Declarations.EtatEcran.MODIFICATION

                If ModifierIllustration() Then
                    ucBandeauButtons.CacherBtnEnregistrer()

                Else
                    'pas de chargement de listes. Il faut tjs revenir dans un etat connu pour que l utilisateur recommence sa saisie
                    Return False
                End If

            Case Declarations.EtatEcran.AJOUT

                If AjouterIllustration() Then

                    ' After a successful insert, IllustrationSource is the entity now tracked by
                    ' db. Switching to MODIFICATION makes the next save an update of that row
                    ' instead of a second insert.
                    EcranEnCours = Declarations.EtatEcran.MODIFICATION

                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    'pas de chargement de listes. Il faut tjs revenir dans un etat connu pour que l utilisateur recommence sa saisie
                    Return False
                End If

        End Select

        'dans les deux autres cas on doit recharger la liste
        ChargerListeElement()

        Return True

    End Function

    '--------------------------------------------------
    'affichage des information sur l'element sélectionné
    '
    '--------------------------------------------------
    Private Sub MiseAjourAffichageDonneesDetail()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' DirectCast fails when nothing is selected. The name is shown without its surrounding
        ' spaces.
        txtNom.Text = Trim(DirectCast(lvIllustration.SelectedItem, Illustration).Nom)
        ' Single throws when no row, or several rows, carry this code. The error is shown and
        ' logged instead of being propagated.
        Dim id As Short = lvIllustration.SelectedValue.Code_Illustration
        Try
            grdFiche.DataContext = (From ill In db.Illustration _
                                    Where ill.Code_illustration = id).Single
        Catch ep As Exception
            MsgBox(ep.Message)
            Call EcritLog(Me.GetType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ep.Message)
        End Try


    End Sub

    '----------------------------------------------------------
    'eventHandler sur le changement d'element selectionner dans la liste
    '
    '-----------------------------------------------------------
    Private Sub LvIllustrationSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvIllustration.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'affichage des boutons Enregistrer et Fermer
        MiseAjourAffichageBoutonAction()

    End Sub

    '----------------------------------------------------------
    'EventHandler sur le click du bouton enregistrer
    '----------------------------------------------------------
    Private Sub BtnEnregistrerClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        EnregistrerModifications()

    End Sub

    '----------------------------------------------------------
    'EventHandler sur le click du bouton Afficher la fiche
    '
    '----------------------------------------------------------
    Private Sub BtnAfficherFicheClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        'pas d'autorisation de modification de l'élément en cours
        ActiverSaisie(False)

        'affichage des boutons actions en fonction de la position 
        MiseAjourAffichageBoutonAction()

        'enregistrer l'enregistrement dans illustrationSource
        IllustrationSource = lvIllustration.SelectedItem

        'copy de l'element dans illustresstionencours
        IllustrationEnCours.CopyFrom(IllustrationSource)

        ' Binds the copy, not the list item, so the read-only sheet never edits the tracked
        ' entity.
        Me.DataContext = IllustrationEnCours
        'on enleve les asterisques pour le rendre consultable
        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed

    End Sub

    '------------------------------------------------------------------
    'EventHandler sur le click du bouton fermer
    'En retour, un boolean pour savoir si traitement a réeellement était réalisé
    '---------------------------------------------------------
    Private Function BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        ' The result tells NavigationServiceNavigating whether navigation may go on. False keeps
        ' the page and cancels the navigation.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case EcranEnCours

            Case Declarations.EtatEcran.CONSULTATION_FICHE

                ' les modifications ont été enregistrées, on bascule sur l'affichage de la liste
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)

                'affichage des boutons Enregistrer et Fermer
                MiseAJourAffichageBoutonAction()

                Return True

            Case Declarations.EtatEcran.CONSULTATION_LISTE

                'naviguation vers le menu principal
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            ' Yes saves, and reaches the exit below only if the save worked. Cancel keeps the edit
            ' screen by returning False.
            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                If ModificationApportee() Then
                    'sauvegarde des modifications 
                    Select Case MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées ?"), MsgBoxStyle.YesNoCancel)

                        Case vbYes

                            If Not EnregistrerModifications() Then
                                Return False
                            End If

                            'La modification s'est bien passé on repart sur la consultation de l'élément modifié
                        Case vbCancel
                            'on fait rien on reste sur l'écran de modification

                            Return False

                        Case Else

                            ' With a parent page, the hosting Window is closed without saving and
                            ' without calling ParentPage.ChargerListeIllustration.
                            If Not IsNothing(ParentPage) Then
                                Dim bRetour As Boolean = True

                                'le parent a demandé a ce que l'enregistrement se fasse directement en base, le fait  de quitter doit
                                'suffire à enregistrer l'enregistrer 
                                'on quitte donc simplement la page en la fermant comme si l'on avait voulu enrgistrer 
                                
                                'Pas de commit des IllustrationEncours car seule la fentre pere doit valider sa transaction


                                'on déclenche la fermeture de page
                                Dim mapage As Window = Parent
                                mapage.Close()
                                Return True

                            Else

                                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                                'on lève l'abonnement de l'objet qui a proposé un élément
                                Me.DataContext = Nothing

                                Return True
                            End If

                    End Select
                End If

                If IsNothing(ParentPage) Then
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                    Return True
                Else
                    ' This is a late-bound call: the parent page object must expose
                    ' ChargerListeIllustration, or the call fails at run time.
                    ParentPage.ChargerListeIllustration()

                    ' Parent must be a Window for this conversion to succeed. Otherwise an
                    ' InvalidCastException is raised.
                    Dim mapage As Window = Parent
                    mapage.Close()
                    Return True
                End If
        End Select

        Return True

    End Function

    '-----------------------------------------------
    'EventHandler sur le click du bouton supprimer du bandeau
    '-----------------------------------------------
    Private Sub BtnSupprimerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' With several rows selected, SelectedItem is the first selected one. Only the
        ' single-selection message uses its name.
        IllustrationSource = lvIllustration.SelectedItem
        Dim msg As String

        'On construit le message
        If lvIllustration.SelectedItems.Count = 1 Then

            msg = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbNewLine & vbNewLine & IllustrationSource.Nom
        Else
            msg = Traduire("Voulez-vous supprimer les éléments sélectionnés ?") & vbNewLine & vbNewLine
            ' Appends each selected name on its own line. For example, names "A" and "B" give the
            ' question, a blank line, then "A", a line break, "B" and a line break.
            msg = lvIllustration.SelectedItems.Cast(Of Illustration)().Aggregate(msg, Function(current, item) current & (item.Nom & vbNewLine))

        End If

        If MsgBox(msg, MsgBoxStyle.Question + vbYesNo) = vbYes Then

            SupprimerIllustration()

            'si suppression faite on a quitté ecran et donc scrollviewer

            If EcranEnCours = Declarations.EtatEcran.MODIFICATION Then
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            End If
            ChargerListeElement()
        End If

        ' The bound object is cleared whether or not the deletion was confirmed.
        Me.DataContext = Nothing

    End Sub

    '-----------------------------------------------
    'EventHandler sur le click du bouton Modifier
    '-----------------------------------------------
    Private Sub BtnModifierClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim id As Integer = lvIllustration.SelectedItem.Code_illustration

        ' A fresh object receives the edits, so the tracked entity stays untouched until the save.
        ' ModificationApportee compares the two.
        IllustrationEnCours = New Illustration

        ' IllustrationSource must be the entity fetched through db, so that copying into it in
        ' ModifierIllustration is submitted as an update. First throws if the code no longer
        ' exists.
        IllustrationSource = (From ill In db.Illustration _
                                  Where ill.Code_illustration = id _
                                  Select ill).First

        'on met a jour l'element en cours avec les données de l element source
        IllustrationEnCours.CopyFrom(IllustrationSource)

        'rafaichir les données
        Me.DataContext = IllustrationEnCours

        ' se mettre en mode affichage des données pour le element selectionné
        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        'pouvoir modifier l'elemnt en cours
        ActiverSaisie(True)
        txtNom.Focus()
        'on remet les asterisques 
        lblasterisqueNom.Visibility = Windows.Visibility.Visible

    End Sub

    '---------------------------------------------
    'event handler sur le click sur le bouton ajouter
    '----------------------------------------------
    Private Sub BtnAjouterClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Two blank objects, so ModificationApportee reports no change until something is entered.
        ' On save, IllustrationSource becomes the inserted entity.
        IllustrationEnCours = New Illustration
        IllustrationSource = New Illustration

        Me.DataContext = IllustrationEnCours

        ' afficher l'ecran d'ajout
        AfficherEcran(Declarations.EtatEcran.AJOUT)

        'pouvoir modifier saisre l'element
        ActiverSaisie(True)
        txtNom.Focus()

        'affichage des boutons Enregistrer et Fermer
        MiseAjourAffichageBoutonAction()

        'on remet les asterisques 
        lblasterisqueNom.Visibility = Windows.Visibility.Visible

    End Sub

    '----------------------------------------------------------
    'EventHandler sur la saisie d'un caractère dans la tadatbox
    '----------------------------------------------------------
    Private Sub TxtNomTextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'au changement du texte, on vérifie si il est modifié par rapport à l'originel.
        'si oui => affichage du bouton Enregistrer
        'si non => masquage du bouton Enregistrer
        'c'est uniquement à ce niveau que l'on traite cet aspect
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    '----------------------------------------------------
    'EventHandler sur le click du bouton de changement de l'illustration
    '-----------------------------------------------------
    Private Sub BtnChangeIllustrationClick(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim dialogueFichier As New OpenFileDialog
        dialogueFichier.Filter = "Images (*.png *.jpg *.gif)|*.png;*.jpg;*.gif|All files (*.*)|*.*"
        dialogueFichier.FilterIndex = 0
        dialogueFichier.Multiselect = False
        dialogueFichier.Title = "Select Image file"

        If dialogueFichier.ShowDialog().GetValueOrDefault() Then

            ' The Save button is shown as soon as a file is picked. Cancelling the dialog changes
            ' nothing.
            ucBandeauButtons.AfficherBtnEnregistrer()

            Dim bi As New BitmapImage()
            bi.BeginInit()
            bi.UriSource = New Uri(dialogueFichier.FileName)
            bi.EndInit()

            Dim encoder As BitmapEncoder = New PngBitmapEncoder
            encoder.Frames.Add(BitmapFrame.Create(bi))
            Using myStream As New System.IO.MemoryStream
                encoder.Save(myStream)

                ' The file is decoded and encoded before the path is stored, so a file that is not
                ' a readable image raises before any path is kept. Only the path is stored on
                ' IllustrationEnCours.
                IllustrationEnCours.Fichier_illustration = dialogueFichier.FileName
                ' Resetting to Nothing before reassigning the same object forces every binding to
                ' re-read IllustrationEnCours. Assigning the same reference alone would raise no
                ' change.
                Me.DataContext = Nothing
                Me.DataContext = IllustrationEnCours
            End Using
        End If

    End Sub

    '----------------------------------------------------
    'EventHandler sur le click du bouton de changement de la vignette
    '-----------------------------------------------------
    Private Sub BtnChangeVigneteClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim dialogueFichier As New OpenFileDialog
        dialogueFichier.Filter = "Images (*.png *.jpg *.gif)|*.png;*.jpg;*.gif|All files (*.*)|*.*"
        dialogueFichier.FilterIndex = 0
        dialogueFichier.Multiselect = False
        dialogueFichier.Title = "Select Image file"

        If dialogueFichier.ShowDialog().GetValueOrDefault() Then
            ucBandeauButtons.AfficherBtnEnregistrer()

            Dim bi As New BitmapImage()
            bi.BeginInit()
            bi.UriSource = New Uri(dialogueFichier.FileName, System.UriKind.Absolute)
            bi.EndInit()
            ' The chosen thumbnail is assigned to imgVignette only.
            imgVignette.Source = bi
            imgVignette.UpdateLayout()            
        End If

    End Sub

    '---------------------------------------------
    'vérifie s'il y a une différence entre l'objet source et l'objet en cours
    'En retour, vrai lorsque il y a difference sinon false
    '----------------------------------------------
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        
        ' Any difference between the edit copy and IllustrationSource, as judged by EstEgal,
        ' counts as a change.
        Return Not (IllustrationEnCours.EstEgal(IllustrationSource))
    End Function

    '---------------------------------------------
    '' mise à jour de l'affichage sur le bandeau du bouton d'action en fonction
    'de la ligne sélectionnée, ou de l'affichage de la fiche
    '---------------------------------------------
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' SelectedIndex is -1 when no row is selected.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvIllustration.SelectedIndex, Declarations.Location.MONDIAL)

    End Sub

    '-------------------------------------------------
    'affiche les elements de l'écran selon l' état voulu
    '-------------------------------------------------
    Private Sub AfficherEcran(newEcran As Declarations.EtatEcran)
        ' EcranEnCours is set before the button strip is refreshed at the end, because
        ' MiseAJourAffichageBoutonAction passes it to ucBandeauButtons.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        
        'affichage des boutons en fonction de l'état voulu
        EcranEnCours = newEcran

        'affichage des elements d'interface selon  l'état de l'écran voulu
        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = Traduire("Gestion des illustrations")
                'visibilite de la vue Liste rendue visible
                grdListe.Visibility = Windows.Visibility.Visible
                'visibilite de la vue fiche rendue invisible
                grdFiche.Visibility = Windows.Visibility.Collapsed

            Case Declarations.EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traduire("Fiche illustration")
                'visibilite de la vue Liste rendue invisible
                grdListe.Visibility = Windows.Visibility.Collapsed
                'visibilite de la vue fiche rendue Visible
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification illustration")
                'visibilite de la vue Liste rendue invisible
                grdListe.Visibility = Windows.Visibility.Collapsed
                'visibilite de la vue fiche rendue Visible
                grdFiche.Visibility = Windows.Visibility.Visible

            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout illustration")
                'visibilite de la vue Liste rendue invisible
                grdListe.Visibility = Windows.Visibility.Collapsed
                'visibilite de la vue fiche rendue Visible
                grdFiche.Visibility = Windows.Visibility.Visible

        End Select

        MiseAJourAffichageBoutonAction()

    End Sub

    '--------------------------------------------------
    ' EventHandler sur le double click sur un element de la liste 
    '
    '---------------------------------------------------
    Private Sub LvIllustrationMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvIllustration.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' A double-click with no row selected does nothing. Otherwise ADMINISTRATEUR decides
        ' between the edit screen and the read-only sheet.
        If IsNothing(lvIllustration.SelectedItem) Then
            Exit Sub
        End If

        'Double clic sur la ligne. On ouvre la fenetre fille
        If ADMINISTRATEUR Then
            'en mode modification pour un administrateur
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            'Affichage de la Fiche de l'élément
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If

    End Sub

    '---------------------------------------------
    'function de fermeture de la fenetre
    '----------------------------------------------
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        
        ' Navigating also fires for this page's own Navigate call in BtnFermerClick. Here sender
        ' is Me, not btnFermer, so the list state returns True and lets that navigation go through
        ' instead of starting another one.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then

            'on stoppe la navigation
            e.Cancel = True

        Else
            ' Setting the WithEvents field to Nothing detaches this handler, so later navigations
            ' of the frame no longer run the close logic of a page already left.
            navigation = Nothing
        End If

    End Sub

    Private WithEvents navigation As System.Windows.Navigation.NavigationService

    '-----------------------------------------
    ' EventHandler sur le chargement du formulaire
    '
    '---------------------------------------
    Private Sub ParamAtelierLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' NavigationService is Nothing until the page is hosted, so it is read here on Loaded
        ' rather than in the constructor. Assigning the WithEvents field is what attaches
        ' NavigationServiceNavigating.
        navigation = NavigationService
    End Sub

End Class
