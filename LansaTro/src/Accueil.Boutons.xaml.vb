' Handles the main window's buttons and menu items: each handler logs its own entry through
' Logger.EcritFunctionName, then either opens a newly built page in the central frame
' fraCadreCentral or forwards to a shared routine such as FicheITK, FicheEpuisette, FicheEvremex,
' SupprimerCalcul or QuitterAppli. Every handler catches any exception, shows its message and
' writes the full text to the log, so a failure leaves the frame on its current page.
' AccueilLoaded must run first: it assigns pageVide, which attaches the pageVide handlers,
' registers the BrowseBack binding, publishes the window in MyMainWindow and may jump straight to
' a breeder page. QuitterAppli's Boolean result decides whether the window is allowed to close.
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Partial Public Class Accueil
    Inherits System.Windows.Window

#Region "Accueil"
#Region "Raccourcis clavier"
    ''' <summary>
    ''' The handlers in this region fire only once AccueilLoaded has assigned pageVide, because
    ''' Handles on a WithEvents field attaches to whatever object the field holds at that moment.
    ''' Each builds a new page, so nothing carries over from an earlier visit.
    ''' </summary>
    Private Sub PageVideBtnRationVideClick() Handles pageVide.BtnRationVideClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim a As New CalculVide
            fraCadreCentral.Navigate(a)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnMineralALaCarteClick() Handles pageVide.BtnMineralALaCarteClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim a As New CDC_calcul
            ' The view model is set as DataContext before Navigate, so the page's bindings already
            ' have their source when it is shown.
            Dim CDCCalculViewModel As New CDCCalculViewModel()
            a.DataContext = CDCCalculViewModel
            fraCadreCentral.Navigate(a)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try

    End Sub

    Private Sub PageVideBtnProduitVideClick() Handles pageVide.BtnProduitVideClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim a As New ProduitVide
            fraCadreCentral.Navigate(a)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnRoadBookClick() Handles pageVide.BtnRoadBookClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The window is passed as sender with a fresh RoutedEventArgs, so the page button runs
            ' the same routine as the toolbar's BtnITKClick.
            FicheITK(Me, New RoutedEventArgs)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnBtnHistoriquesClick() Handles pageVide.BtnGestionRationsClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' MNU_SupprimerCalcul is passed as sender, so SupprimerCalcul receives the same
            ' arguments it would get from that menu item. The event handled is
            ' BtnGestionRationsClick, whatever the sub's name says.
            SupprimerCalcul(MNU_SupprimerCalcul, New RoutedEventArgs)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnEpuisetteClick() Handles pageVide.BtnEpuisetteClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            FicheEpuisette(Me, New RoutedEventArgs)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnEvremexClick() Handles pageVide.BtnEvremexClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            FicheEvremex(Me, New RoutedEventArgs)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnExitClick() Handles pageVide.BtnExitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The exit button is routed through BtnQuitteClick, so it gets the QuitterAppli check
            ' and the End that follows it.
            BtnQuitteClick(Me, New RoutedEventArgs)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' The toolbar handlers pass their own sender and event args straight on to the shared
    ''' routines.
    ''' </summary>
    Private Sub BtnEpuisetteClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            FicheEpuisette(sender, e)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnEvremexClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            FicheEvremex(sender, e)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnITKClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            FicheITK(sender, e)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnProduitEleveurClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            FicheParamProduitTechnicien(sender, e)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnCDCClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The only difference from BtnCDCNationalClick is the Location value given to
            ' Param_CDC, REGIONAL here.
            fraCadreCentral.Navigate(New Param_CDC(Declarations.Location.REGIONAL))
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnCDCNationalClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Same page as BtnCDCClick, built with NATIONAL.
            fraCadreCentral.Navigate(New Param_CDC(Declarations.Location.NATIONAL))
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnConditionnementClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(New Param_conditionnement)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnMargeClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(New Param_marge)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnPresentationsClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(New Param_presentation)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnTonnageClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(New Param_tonnage)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub BtnZoneClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(New Param_zone)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' End runs after the Try block, so the process stops even when QuitterAppli throws. When it
    ''' returns False the sub leaves without ending. End skips the Closing handler and WPF shutdown.
    ''' </summary>
    Private Sub BtnQuitteClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If Not QuitterAppli() Then Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
        End
    End Sub

    Private Sub MnuNouveautesClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MNU_Nouveautes.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Dir returns an empty string when the file is missing, so the length test runs only
            ' on an existing file. The path is REP_APPLI plus \Nouveautes_, the language
            ' abbreviation and .RTF.
            If Dir(REP_APPLI & "\Nouveautes_" & LANGUE_ABBR & ".RTF") <> "" Then
                ' A file of 100 bytes or fewer is ignored without any message. A longer one is
                ' opened by Process.Start with the program the shell associates with .RTF.
                If FileLen(REP_APPLI & "\Nouveautes_" & LANGUE_ABBR & ".RTF") > 100 Then
                    System.Diagnostics.Process.Start(REP_APPLI & "\Nouveautes_" & LANGUE_ABBR & ".RTF")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub MnuEtatVersionsClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(New EtatVersions)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub MnuProchainMotDePasseClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The prompt shows the key from GestionPwd.RenvoieNoSerieDd, then a line break from
            ' ChrW(10) and ChrW(13), then the request. The current MOT_DE_PASSE_SUIVANT is the
            ' default answer. Cancel makes InputBox return an empty string, which still overwrites
            ' the global but skips the writes below.
            MOT_DE_PASSE_SUIVANT = InputBox(TraitementChaines.Traduire("Rappel, clé à communiquer : ", False, False, "") & GestionPwd.RenvoieNoSerieDd() & ChrW(10) & ChrW(13) & TraitementChaines.Traduire("Veuillez saisir le prochain mot de passe en respectant les minuscules/majuscules :", False, False, ""), "", MOT_DE_PASSE_SUIVANT)
            If MOT_DE_PASSE_SUIVANT <> "" Then
                ' Only a non-empty answer reaches the INI: NEXTPWD gets the new value, and
                ' MOT_DE_PASSE_A_SIGNALER in the same SECURITE section is set to NON.
                WritePrivateProfileString("SECURITE", "NEXTPWD", MOT_DE_PASSE_SUIVANT, NOM_FICHIER_INI)
                WritePrivateProfileString("SECURITE", "MOT_DE_PASSE_A_SIGNALER", "NON", NOM_FICHIER_INI)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Friend, so code outside the window can return the frame to the page RenvoiePageVide gives at
    ''' call time, which need not be the object held in pageVide.
    ''' </summary>
    Friend Sub RechargerNavigator()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub MnuQuitterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MNU_Quitter.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Unlike BtnQuitteClick, the result is ignored and no End follows.
            QuitterAppli()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub MnuTraductionClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            fraCadreCentral.Navigate(New TraductionApplication)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub AccueilLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            ' Icône dans la barre des tâches
            ChangerIconeApplication(Me)

            ' Assigning the field attaches the pageVide handlers above to this object, so this
            ' must come before the frame navigates to it.
            pageVide = GestionInterfaces.ApplicationJalveLio.RenvoiePageVide
            ' Gestion BrowseBack
            Me.CommandBindings.Add(New CommandBinding(NavigationCommands.BrowseBack, OnBrowseBack()))
            NavigationCommands.BrowseBack.InputGestures.Clear()

            ' The version text is stored in the global and shown, after a leading space, as the
            ' AppVersion menu header.
            VersionApplicationTxt = RenvoieVersionApplication()
            AppVersion.Header = " " & VersionApplicationTxt

            ' Published before the first navigation, so code reached from pages can find the main
            ' window.
            MyMainWindow = Me
            fraCadreCentral.Navigate(pageVide) ' Initialisation
            ' The waiting label is hidden once the empty page has been requested.
            lblPatience.Visibility = Windows.Visibility.Collapsed

            InitialiserFormPrincipal()

            Rafraichit()

            ' Computed only after InitialiserFormPrincipal and Rafraichit have run, and kept in
            ' CentralisationPossible for later checks.
            CentralisationPossible = VerifieCentralisationPossible()

            ' The block runs only when a code is set. An empty string or "0" leaves the empty page
            ' showing. VB's And evaluates both comparisons, which is harmless for strings.
            If CODE_HERACLES_ELEVEUR <> "" And CODE_HERACLES_ELEVEUR <> "0" Then
                Dim Eleveur As Eleveur = EleveurViewModel.GetElementByCodeHeracles(CODE_HERACLES_ELEVEUR, -1, -1)
                If IsNothing(Eleveur) Then
                    ' Cloture ELeveur dans heracles, on lance le lien avec heracles
                    Dim aLienHeracles As New LienHeracles()
                    ' With no match, the linking page opens with a translated alarm, and Exit Sub
                    ' skips the breeder page entirely.
                    aLienHeracles.SetAlarm(TraitementChaines.Traduire("Cet éleveur n'a pas de correspondance dans HERACLES. ", False, False, "") & TraitementChaines.Traduire("Associez-le depuis cet écran...", False, False, ""))
                    fraCadreCentral.Navigate(aLienHeracles)
                    Exit Sub
                End If

                ' The lookup is repeated, and its result alone decides what follows. If it now
                ' finds nothing, End stops the process immediately, without Closing or
                ' QuitterAppli.
                Eleveur = EleveurViewModel.GetElementByCodeHeracles(CODE_HERACLES_ELEVEUR, -1, -1)
                If Not IsNothing(Eleveur) Then
                    Dim aParamEleveur As New Param_Eleveur()
                    ' Init receives the record before navigation, so the page has it when shown.
                    aParamEleveur.Init(Eleveur)
                    fraCadreCentral.Navigate(aParamEleveur)

                Else
                    ' Probleme ELeveur absent dans la base
                    MsgBox(TraitementChaines.Traduire("Cet éleveur n'est pas présent dans ", False, False, "") & NOM_APPLI_AFFICHAGE & " !", MsgBoxStyle.OkOnly, Nothing)
                    End
                End If


            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub MnuChangerModeClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The three flags always change together. The header names the mode the next click
            ' switches to: it reads Administateur while the user is leaving that mode.
            If ADMINISTRATEUR Then
                MNU_ChangerMode.Header = "Mode ""Administateur"""
                ADMINISTRATEUR = False
                ADMINISTRATEUR_APPLICATION = False
                DEVELOPPEUR = False
            Else
                MNU_ChangerMode.Header = "Mode ""Utilisateur"""
                ADMINISTRATEUR = True
                ADMINISTRATEUR_APPLICATION = True
                DEVELOPPEUR = True
            End If

            ' Rafraichit runs after the flags change, so the interface reflects the new mode.
            Rafraichit()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub MnuCentralisationToutClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MNU_CentralisationTout.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Answering No leaves before the cursor is changed, so the reset after the Try has
            ' nothing to undo.
            If MsgBox(TraitementChaines.Traduire("Voulez-vous renvoyer l'intégralité de vos données sur le serveur central ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                Exit Sub
            End If

            Dim finPossible As Boolean = True
            ' Choosing the simple synchronisation sets finPossible to False, which makes the call
            ' identical to MnuSynchronisationClick. For example, Yes then Yes calls
            ' VerifieCentralisation("", 2, False, True), while Yes then No passes True.
            If MsgBox(TraitementChaines.Traduire("Ne voulez-vous pas plutôt faire une simple synchronisation des données modifiées ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
                finPossible = False
            End If

            ' The wait cursor is set only after both questions, so the dialogs show the normal
            ' cursor.
            Mouse.OverrideCursor = Cursors.Wait


            GestionCentralisation1.VerifieCentralisation("", 2, finPossible, True)

            MsgBox(TraitementChaines.Traduire("Centralisation terminée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
        ' Reached after success or a caught exception. It sets the override to Arrow rather than
        ' clearing it.
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    Private Sub MnuSynchronisationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MNU_Synchronisation.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If MsgBox(TraitementChaines.Traduire("Voulez-vous centraliser toutes les modifications sur la base centrale ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                Exit Sub
            End If

            Mouse.OverrideCursor = Cursors.Wait

            ' Same call as the full centralisation, with finPossible fixed at False.
            GestionCentralisation1.VerifieCentralisation("", 2, False, True)


            MsgBox(TraitementChaines.Traduire("Centralisation terminée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    Private Sub MnuSuppressionProduitClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim supp As New SuppressionProduit
            ' A new page is built on each click, so the frame never reuses an earlier instance.
            fraCadreCentral.Navigate(supp)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Closing goes ahead only when QuitterAppli returns True. If QuitterAppli throws, e.Cancel
    ''' stays False after the message, so the window still closes.
    ''' </summary>
    Private Sub Accueil_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If Not QuitterAppli() Then
                e.Cancel = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.ToString)
        End Try
    End Sub

#End Region
End Class
