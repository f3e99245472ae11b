' Partial class of the Accueil window that opens, saves, sends, restores and compacts the data
' base and shows the parameter screens. Most handlers share one pattern: log the method name,
' build a new page and navigate the central frame fraCadreCentral to it, or call one GestionBase
' routine. Any exception is shown in a message box and written in full to the log, so no handler
' passes an error on. Opening a base shows pageVide, calls GestionBase.ChangerBase and passes its
' Boolean result to ApresChangementBase, which refreshes logo, icons and the empty page and runs
' the data checks only on success.
Imports System.ComponentModel
Imports System.Deployment.Application
Imports System.Windows
Imports System.Windows.Input
Imports System.IO

Partial Public Class Accueil
    Inherits System.Windows.Window

#Region "Propriétés"
    Private WithEvents _ad As ApplicationDeployment
    ''' <summary>
    ''' Empty page shown in the frame while a base is being changed. ApresChangementBase replaces it
    ''' with the page from GestionInterfaces.ApplicationJalveLio.RenvoiePageVide, so any
    ''' Navigate(pageVide) before that call shows the value held from the previous change.
    ''' </summary>
    Public WithEvents pageVide As IPageVide
#End Region

#Region "Evènements"

    ''' <summary>
    ''' Bubble routing lets a raise on any child element travel up through the tree to this window,
    ''' with Accueil as the owner type; the CLR event below only adds and removes handlers on this
    ''' key.
    ''' </summary>
    Public Shared ReadOnly ShowPatienterEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ShowPatienter", RoutingStrategy.Bubble, GetType(DependencyPropertyChangedEventHandler), GetType(Accueil))
    ''' <summary>
    ''' Same registration for the event that hides the waiting indication, kept as a separate key so
    ''' each event's handlers are independent.
    ''' </summary>
    Public Shared ReadOnly HidePatienterEvent As RoutedEvent = EventManager.RegisterRoutedEvent("HidePatienter", RoutingStrategy.Bubble, GetType(DependencyPropertyChangedEventHandler), GetType(Accueil))

    ''' <summary>
    ''' Doit être surchargé par la page accueil spécifique. Ce n'est pas de bonne logique pour l'instant, à voir comment faire mieux.
    ''' </summary>
    Public Custom Event ShowPatienter As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Stores the handler in this element's routed event table, so it runs when
            ' ShowPatienterEvent is raised on this window or bubbles up from a descendant.
            Me.AddHandler(ShowPatienterEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ShowPatienterEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Doit être surchargé par la page accueil spécifique. Ce n'est pas de bonne logique pour l'instant, à voir comment faire mieux.
    ''' </summary>
    Public Custom Event HidePatienter As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Same wiring for HidePatienterEvent; adding and removing must use the same delegate
            ' instance for the removal to take effect.
            Me.AddHandler(HidePatienterEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HidePatienterEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
        End RaiseEvent
    End Event
#End Region

    ''' <summary>
    ''' Permet à la page accueil de récupérer les informations pour retourner à la page de sélection d'application
    ''' </summary>
    Public Function OnBrowseBack() As ExecutedRoutedEventHandler
        ' Only logs the call; callers always receive Nothing, so any code that uses the returned
        ' handler must accept a null value.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return Nothing
    End Function

    ''' <summary>
    ''' MyClass.GetType returns the runtime type, so a derived window logs its own class name here.
    ''' The outer Try means the constructor itself never throws, so a caller always gets a window
    ''' object back, even after an error.
    ''' </summary>
    Sub New()
        ' Cet appel est requis par le concepteur.
        GestionApplication.EcritLog(MyClass.GetType.Name & ":New")
        Try
            ' A failure in InitializeComponent is logged, then passed on to the message box below.
            ' Otherwise construction goes on to TraduireForm, whose errors also reach it.
            Try
                InitializeComponent()
                ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
            Catch e As Exception
                ' Records the exception with the current method before the rethrow, so this
                ' failure is logged here and again as text by the outer handler.
                Logger.ErrorWithoutMessage(e, System.Reflection.MethodBase.GetCurrentMethod)
                ' A bare Throw keeps the original stack trace for the outer Catch and its log
                ' entry.
                Throw
            End Try
            ' Reached only when InitializeComponent succeeded, because the rethrow above skips it;
            ' the form is translated once its named controls exist.
            GestionApplication.TraduireForm(Me)
        Catch e As Exception
            ' The user sees only the message, while the log gets ToString with the type and stack
            ' trace.
            MsgBox(e.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(e.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Web 2
    ''' </summary>
    Public Sub FicheRecupererBase(sender As Object, e As RoutedEventArgs)
        ' Has no Handles clause here. Each call builds a new RecuperationBase page, so nothing
        ' from an earlier visit is kept.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            'On crée un objet pointant sur cette nouvelle fenêtre
            Dim rec = New RecuperationBase()
            'On affiche la fenêtre
            fraCadreCentral.Navigate(rec)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Permet d'ouvrir une base de données quelconque avec les fenêtres de recherches
    ''' </summary>
    Public Sub FicheOuvrirBase(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The frame shows the current empty page during ChangerBase. ApresChangementBase
            ' navigates again, to the page it fetches after the change.
            fraCadreCentral.Navigate(pageVide)
            ' The Boolean result only decides whether ApresChangementBase runs the product and
            ' breeder checks.
            Dim reussi As Boolean = GestionBase.ChangerBase("")
            ' Called for both results, so logo, icons and main form are refreshed even when the
            ' change failed.
            ApresChangementBase(reussi)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' sender is used late-bound: its Header must hold the full path of a base file, otherwise
    ''' File.Exists or the Path calls throw and the Catch below reports it.
    ''' </summary>
    Public Sub DerniereBaseClick(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Starts False so a failure before a ChangerBase call leaves the data checks skipped.
            Dim reussi As Boolean = False
            fraCadreCentral.Navigate(pageVide)
            'Ajout de la verif de l'existence du fichier
            If System.IO.File.Exists(sender.Header) Then

                ' Splits the path into three parts, e.g. "D:\Data\elevage.mdb" gives sFIC
                ' "elevage.mdb", sREP "D:\Data" and sDISK "D:\".
                Dim sFIC As String = System.IO.Path.GetFileName(sender.Header)
                Dim sREP As String = System.IO.Path.GetDirectoryName(sender.Header)
                Dim sDISK As String = System.IO.Path.GetPathRoot(sender.Header)

                ' The three-part overload opens the file found on disk directly, without the call
                ' with an empty string used in the other branch.
                reussi = GestionBase.ChangerBase(sFIC, sREP, sDISK)

            Else
                ' Each fixed fragment is translated on its own and the raw path from Header is
                ' inserted between them, so the path itself is never translated.
                MsgBox(TraitementChaines.TradSansBase("La base") & " " & sender.Header & " " & TraitementChaines.TradSansBase("n'existe pas, il va falloir indiquer où se trouve cette base !"), MsgBoxStyle.OkOnly, Nothing)
                ' The result of this call is kept in reussi, so ApresChangementBase runs the
                ' product and breeder checks when a base gets opened here.
                reussi = GestionBase.ChangerBase("")
            End If
            ' Runs on both branches with whichever result was obtained.
            ApresChangementBase(reussi)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: logo from the ini settings, then a fresh empty page, then the two icon
    ''' calls, then navigation and form initialisation, and last the checks that need an opened
    ''' base. The refresh steps run for both values of reussi; the breeder check also requires
    ''' PROJET_DATA.
    ''' </summary>
    Private Sub ApresChangementBase(ByVal reussi As Boolean)
        Try
            GestionInterfaces.InitLogoParIni()
            ' Fetched before the Navigate below so the frame shows the page built for the new base
            ' rather than the old instance.
            pageVide = GestionInterfaces.ApplicationJalveLio.RenvoiePageVide
            GestionApplication.ModifieIcone()
            GestionApplication.ChangerIconeApplication(Me)


            ' Navigates to the refreshed page before InitialiserFormPrincipal so the main form is
            ' set up with the new page already in the frame.
            fraCadreCentral.Navigate(pageVide)
            InitialiserFormPrincipal()

            If reussi Then
                ' Both checks receive this window, and they run only after the interface has been
                ' rebuilt for the new base.
                GestionApplication.VerificationProduitsSansOrigine(Me)
                If PROJET_DATA Then EleveurViewModel.VerificationEleveursSansCodeGescom(Me)
            End If
        Catch ex As Exception
            ' An exception stops the remaining steps; e.g. a failure in ModifieIcone skips
            ' navigation, form setup and both checks.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

#Region "Système"

    ''' <summary>
    ''' Each handler in this region is wired to a menu item by its Handles clause and calls a single
    ''' GestionBase routine, reporting errors without passing them on.
    ''' </summary>
    Private Sub FicheEnregistrerBase(sender As Object, e As RoutedEventArgs) Handles MNU_Enregistrer.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            GestionBase.SauvegargerBaseSous()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike its neighbours, this one shows a new EnvoieBase page in the frame instead of calling
    ''' GestionBase directly.
    ''' </summary>
    Private Sub FicheEnvoyerBase(sender As Object, e As RoutedEventArgs) Handles MNU_Envoyer.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' On crée un objet pointant sur cette nouvelle fenêtre
            Dim env = New EnvoieBase()
            ' On affiche la fenêtre
            fraCadreCentral.Navigate(env)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheSauvegarderBase(sender As Object, e As RoutedEventArgs) Handles MNU_Sauvegarder.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            GestionBase.SauvegargerBaseLocal()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheSauvegarderBaseInet(sender As Object, e As RoutedEventArgs) Handles MNU_SauvegarderInet.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Passes True to SauveBaseInternet; the other save entries use SauvegargerBaseLocal
            ' and SauvegargerBaseSous.
            GestionBase.SauveBaseInternet(True)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheRestaurerBase(sender As Object, e As RoutedEventArgs) Handles MNU_Restaurer.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            GestionBase.RestaurerBase()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub MNU_TransfertBase_Click(sender As Object, e As RoutedEventArgs) Handles MNU_TransfertBase.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            GestionBase.TransfererBase()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    'new compactage de base
    Private Sub FicheCompactageBase(sender As Object, e As RoutedEventArgs) Handles MNU_Compactage.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Passes True to CompacterBase, as the internet save does to its routine.
            GestionBase.CompacterBase(True)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheCreerBaseVide(sender As Object, e As RoutedEventArgs) Handles MNU_Creer.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            GestionBase.CreerBaseVide()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

#End Region

#Region "Paramètres"

    Private Sub FicheParamApplication(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The flag picks which of two parameter pages opens; both go into the same frame, and
            ' each click builds a new instance.
            If PUBLICATION_CDC_PARAMETRAGE = True Then
                Dim paramAppli = New ParamAppli2020()
                fraCadreCentral.Navigate(paramAppli)
            Else
                Dim paramAppli = New ParamApplication()
                fraCadreCentral.Navigate(paramAppli)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter handlers without a Handles clause run only when attached from outside this
    ''' class; each builds its page afresh on every call.
    ''' </summary>
    Private Sub FicheParamAtelier(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' On crée un objet pointant sur cette nouvelle fenêtre
            Dim paramAtelier = New Param_Atelier()
            ' On affiche la fenêtre
            fraCadreCentral.Navigate(paramAtelier)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamEquation(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' On crée un objet pointant sur cette nouvelle fenêtre
            Dim paramEquation = New Param_equation_besoin()
            ' On affiche la fenêtre
            fraCadreCentral.Navigate(paramEquation)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the needs-equation page, with the Cristal equation page.
    ''' </summary>
    Private Sub FicheParamEquationCristal(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim paramEquation = New Param_Equation_Cristal()
            fraCadreCentral.Navigate(paramEquation)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern with the linearisation page.
    ''' </summary>
    Private Sub FicheParamEquationLinearisation(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim paramEquation = New Param_linearisation_equation()
            fraCadreCentral.Navigate(paramEquation)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new AccueilView, lets it read this window, then replaces DataContext so every
    ''' binding is evaluated against the new object instead of the old one.
    ''' </summary>
    Public Sub Rafraichit()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim pageVue = New AccueilView()
            pageVue.Rafraichit(Me)
            Me.DataContext = pageVue
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs InitializeComponent again on the existing window, then UpdateLayout forces an immediate
    ''' measure and arrange pass instead of waiting for the next layout cycle.
    ''' </summary>
    Public Sub Reload()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            InitializeComponent()
            UpdateLayout()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Wired to MNU_Eleveur.Click; under any value of the two flags tested it navigates to a new
    ''' Param_Eleveur page.
    ''' </summary>
    Private Sub FicheParamEleveur(sender As Object, e As RoutedEventArgs) Handles MNU_Eleveur.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If (DEVELOPPEUR = True And VERSION_TEST = True) Then
                Dim paramEleveur = New Param_Eleveur()
                fraCadreCentral.Navigate(paramEleveur)
            Else
                Dim paramEleveur = New Param_Eleveur()
                fraCadreCentral.Navigate(paramEleveur)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamEspece(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' On crée un objet pointant sur cette nouvelle fenêtre
            Dim paramEspece = New Param_Espece()
            ' On affiche la fenêtre
            fraCadreCentral.Navigate(paramEspece)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    '26/04/2011 Nouveau > Param_famille
    Private Sub FicheParamFamille(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim paramFamille = New Param_famille()
            fraCadreCentral.Navigate(paramFamille)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamObjetsImprimables(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Lists the printable objects in a new page per call, like the other parameter
            ' screens.
            Dim objsImprimables = New ObjetsImprimables()
            fraCadreCentral.Navigate(objsImprimables)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamModeleTechnicien(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim mods = New ModelesImpression()
            ' SetModele is called before Navigate so the page opens on the chosen level; the
            ' regional and national handlers below differ only in the Location value.
            mods.SetModele(Location.ELEVEUR)
            fraCadreCentral.Navigate(mods)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamModeleRegional(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim mods = New ModelesImpression()
            ' Regional level of the same print-model page.
            mods.SetModele(Location.REGIONAL)
            fraCadreCentral.Navigate(mods)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamModeleNational(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim mods = New ModelesImpression()
            ' National level of the same print-model page.
            mods.SetModele(Location.NATIONAL)
            fraCadreCentral.Navigate(mods)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamIndicateur(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Indicator parameters, then their comparison page below, each built fresh per click.
            Dim paramIndicateur = New Param_Indicateur()
            fraCadreCentral.Navigate(paramIndicateur)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamIndicateurComparaison(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim indicateursComparaison = New IndicateursComparaison()
            fraCadreCentral.Navigate(indicateursComparaison)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The wait cursor is set before the Yes/No question, so it stays up while the box is open.
    ''' Both answers reach the reset below, and an exception also clears the override.
    ''' </summary>
    Private Sub ForcerRecupAppuis(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
            If MsgBox(TraitementChaines.Traduire("Voulez-vous récupérer les appuis techniques ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
                ' Lorsque l'on vient dans le paramétrage, on force la récupération des appuis 
                Dim fic As String = GestionMAJAppuis.VerifierMAJAppuis(True)
                ' AppuisARecuperer is tested right after VerifierMAJAppuis; fic, the value that
                ' call returned, is what RecupererMAJAppuis receives.
                If AppuisARecuperer Then
                    lblPatience.Visibility = Windows.Visibility.Visible
                    lblPatience.Text = TraitementChaines.Traduire("Patience, récupération en cours...", False, False, "")
                    ' DoEvents pumps pending window messages and UpdateLayout runs a layout pass,
                    ' so the label is drawn before RecupererMAJAppuis blocks the UI thread.
                    System.Windows.Forms.Application.DoEvents()
                    UpdateLayout()
                    GestionMAJAppuis.RecupererMAJAppuis(fic)
                    lblPatience.Visibility = Windows.Visibility.Collapsed
                    ' Same pumping after hiding the label, so it disappears before the method goes
                    ' on.
                    System.Windows.Forms.Application.DoEvents()
                    UpdateLayout()
                End If
            End If
            ' Collapses the label on every path that reaches here, including a No answer or
            ' nothing to fetch, before the cursor override is cleared.
            lblPatience.Visibility = Windows.Visibility.Collapsed
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            ' Clears the override first so the error box appears with the normal cursor.
            System.Windows.Input.Mouse.OverrideCursor = Nothing
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

#End Region

End Class
