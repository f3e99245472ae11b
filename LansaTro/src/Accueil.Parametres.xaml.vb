' Menu handlers of the Accueil window that open parameter, update and calculation screens, mostly
' by building a new page and showing it in the fraCadreCentral frame. Each handler logs its own
' name through Logger.EcritFunctionName, then, inside a Try, constructs its target, applies any
' setup call (a Location, a TypeCritere or product settings) and navigates the frame to it. An
' exception raised inside the Try is shown to the user through FunctionsApplication.MsgBox and
' written in full through GestionApplication.EcritLog, so it does not leave the handler. The three
' extraction handlers never touch the frame and call FunctionsApplication.ExtractionCritere
' instead. AfficherEcranCalcul may open a modal window and leave the frame on pageVide.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Reflection

Partial Public Class Accueil
    Inherits System.Windows.Window

#Region "Evenements"
    ''' <summary>
    ''' CacherAlarm runs on the new LienHeracles before Navigate, so the page is already in that
    ''' state when the frame shows it; this is the only handler here that makes that call.
    ''' </summary>
    Private Sub FicheLienHeracles(sender As Object, e As RoutedEventArgs)
        ' The logging call sits before the Try, so an exception thrown by Logger.EcritFunctionName
        ' is not caught by this handler's Catch; every handler in this file has the same layout.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' A fresh page is built on every click, so nothing entered during an earlier visit
            ' carries over through this handler.
            Dim FenLienHeracles As New LienHeracles
            FenLienHeracles.CacherAlarm()
            ' If the constructor or CacherAlarm throws, Navigate is never reached and the frame
            ' keeps whatever it was showing before the click.
            fraCadreCentral.Navigate(FenLienHeracles)
        Catch ex As Exception
            ' Only ex.Message reaches the user, while ex.ToString, which adds the exception type
            ' and stack trace, goes to the log; every Catch in the file ends with this same pair
            ' of calls.
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheTransfertProduits(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' The constructor always receives False from this handler; no other value is passed to
            ' TransfertProduits2015 anywhere in this file.
            Dim FenTransfertProduits As New TransfertProduits2015(False)
            fraCadreCentral.Navigate(FenTransfertProduits)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamNutriment(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Param_Nutriment takes its Location through the constructor, whereas TarifEvremex
            ' receives its Location through Init after construction; this handler passes MONDIAL.
            Dim FenParamNutriment As New Param_Nutriment(Location.MONDIAL)
            fraCadreCentral.Navigate(FenParamNutriment)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamNutrimentRegional(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Same page class as FicheParamNutriment; the only difference is Location.REGIONAL in
            ' place of MONDIAL.
            Dim FenParamNutriment As New Param_Nutriment(Location.REGIONAL)
            fraCadreCentral.Navigate(FenParamNutriment)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamEvremexTarif(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' A new TarifEvremex is built per click, so opening the regional tariffs after the
            ' world tariffs never reuses an instance that was initialised with MONDIAL.
            Dim FenParamEvremexTarif As New TarifEvremex
            ' Init comes after construction and before Navigate, so the location is set before the
            ' frame displays the page; the two tariff handlers differ only in this argument.
            FenParamEvremexTarif.Init(Location.MONDIAL)
            fraCadreCentral.Navigate(FenParamEvremexTarif)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamEvremexTarifRegionaux(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamEvremexTarif As New TarifEvremex
            ' REGIONAL here; otherwise identical to FicheParamEvremexTarif, including the
            ' Init-then-Navigate order.
            FenParamEvremexTarif.Init(Location.REGIONAL)
            fraCadreCentral.Navigate(FenParamEvremexTarif)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub MAJDonneesAppli(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Inside a New expression the name is looked up as a type, so this builds the
            ' MAJDonneesAppli page rather than referring to the handler that shares its name.
            Dim FenMaj As New MAJDonneesAppli
            fraCadreCentral.Navigate(FenMaj)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamRace(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' No setup call runs between construction and Navigate, so the page starts from
            ' whatever its parameterless constructor establishes; the same holds for every handler
            ' that calls Navigate alone.
            Dim FenParamRace As New Param_Race
            fraCadreCentral.Navigate(FenParamRace)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub FicheParamMonnaie(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamMonnaie As New Param_monnaies
            fraCadreCentral.Navigate(FenParamMonnaie)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamParametre(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamPays As New Param_Parametre()
            fraCadreCentral.Navigate(FenParamPays)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamProduitEolia(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' The two Eolia entries open distinct page classes, Param_Produit_Eolia here and
            ' Param_Eolia_ITK in the next handler, with no shared setup.
            Dim FenParamProduitEolia As New Param_Produit_Eolia()
            fraCadreCentral.Navigate(FenParamProduitEolia)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamEoliaITK(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamEoliaITK As New Param_Eolia_ITK()
            fraCadreCentral.Navigate(FenParamEoliaITK)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCategorieProduit(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamCategorieProduit As New Param_Categorie_Produit()
            fraCadreCentral.Navigate(FenParamCategorieProduit)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamProduction(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamProduction As New Param_Production()
            fraCadreCentral.Navigate(FenParamProduction)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereProduction(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamCriterePro As New Param_Critere_Production()
            ' Param_Critere_Production serves three menu entries, and SetCritere selects the
            ' family before Navigate: Critere here, CritereEconomique in
            ' FicheParamCritereEconomique and CritereElevage in FicheParamCritereElevage.
            FenParamCriterePro.SetCritere(TypeCritere.Critere)
            fraCadreCentral.Navigate(FenParamCriterePro)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereEconomique(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamCriterePro As New Param_Critere_Production()
            ' Economic family of the same page; a separate instance, so it never shares state with
            ' the Critere or CritereElevage screens.
            FenParamCriterePro.SetCritere(TypeCritere.CritereEconomique)
            fraCadreCentral.Navigate(FenParamCriterePro)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereElevage(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamCriterePro As New Param_Critere_Production()
            ' Breeding family; the third of the three SetCritere values used with
            ' Param_Critere_Production.
            FenParamCriterePro.SetCritere(TypeCritere.CritereElevage)
            fraCadreCentral.Navigate(FenParamCriterePro)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereValeur(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamCritereValeur As New Param_Criteres_Valeurs()
            ' Param_Criteres_Valeurs follows the same three-way split by TypeCritere as
            ' Param_Critere_Production, again set before the frame shows the page.
            FenParamCritereValeur.SetCritere(TypeCritere.Critere)
            fraCadreCentral.Navigate(FenParamCritereValeur)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereValeurEconomique(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamCritereValeur As New Param_Criteres_Valeurs()
            ' CritereEconomique for the value screen, mirroring FicheParamCritereEconomique.
            FenParamCritereValeur.SetCritere(TypeCritere.CritereEconomique)
            fraCadreCentral.Navigate(FenParamCritereValeur)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereValeurElevage(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamCritereValeur As New Param_Criteres_Valeurs()
            ' CritereElevage for the value screen, mirroring FicheParamCritereElevage.
            FenParamCritereValeur.SetCritere(TypeCritere.CritereElevage)
            fraCadreCentral.Navigate(FenParamCritereValeur)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereExtraction(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' No page is created here, so the frame keeps its current content; all of the work
            ' happens inside ExtractionCritere, and any exception it throws reaches the same Catch
            ' as a failed navigation.
            FunctionsApplication.ExtractionCritere(TypeCritere.Critere)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereEconomiqueExtraction(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Economic criteria extraction; like the other two extraction handlers, it differs
            ' only in the TypeCritere passed.
            FunctionsApplication.ExtractionCritere(TypeCritere.CritereEconomique)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamCritereElevageExtraction(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Breeding criteria extraction; it completes the three TypeCritere values used across
            ' the criterion, value and extraction handlers.
            FunctionsApplication.ExtractionCritere(TypeCritere.CritereElevage)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamNiveauProduction(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamNiveauProduction As New Param_Niveau_Production()
            fraCadreCentral.Navigate(FenParamNiveauProduction)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamContraintes(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamContrainte As New Param_Contraintes()
            fraCadreCentral.Navigate(FenParamContrainte)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamProduitNational(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamProduit As New Param_Produit()
            ' SetProduit takes the Location first; the trailing 0 and False are identical in all
            ' four product handlers, so only the level varies: NATIONAL here, then REGIONAL,
            ' ELEVEUR and MONDIAL in the three that follow.
            FenParamProduit.SetProduit(Location.NATIONAL, 0, False)
            fraCadreCentral.Navigate(FenParamProduit)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamProduitRegional(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamProduit As New Param_Produit()
            ' REGIONAL level of the same product page, configured before Navigate.
            FenParamProduit.SetProduit(Location.REGIONAL, 0, False)
            fraCadreCentral.Navigate(FenParamProduit)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamProduitTechnicien(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamProduit As New Param_Produit()
            ' This handler passes Location.ELEVEUR to SetProduit, with the same 0 and False as its
            ' siblings.
            FenParamProduit.SetProduit(Location.ELEVEUR, 0, False)
            fraCadreCentral.Navigate(FenParamProduit)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamProduitMondial(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamProduit As New Param_Produit()
            ' MONDIAL level; the last of the four product handlers built on Param_Produit.
            FenParamProduit.SetProduit(Location.MONDIAL, 0, False)
            fraCadreCentral.Navigate(FenParamProduit)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamSystemeElevage(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamSysElevage As New Param_Systeme_Elevage()
            fraCadreCentral.Navigate(FenParamSysElevage)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamLangues(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamLangues As New Param_Langue()
            fraCadreCentral.Navigate(FenParamLangues)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamLettresMyriade(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamLettresMyriade As New Param_LettresMyriade()
            fraCadreCentral.Navigate(FenParamLettresMyriade)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamPays(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamPays As New Param_Pays()
            fraCadreCentral.Navigate(FenParamPays)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamTypePrix(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamTypePrix As New Param_Type_Prix()
            fraCadreCentral.Navigate(FenParamTypePrix)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamPrix(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamPrix As New Param_Prix()
            fraCadreCentral.Navigate(FenParamPrix)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamRegion(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamRegion As New Param_Region()
            fraCadreCentral.Navigate(FenParamRegion)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamTechnicien(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamTechnicien As New Param_Technicien()
            fraCadreCentral.Navigate(FenParamTechnicien)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamUsine(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamUsine As New Param_Usine()
            fraCadreCentral.Navigate(FenParamUsine)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The screen depends on GestionInterfaces.ApplicationJalveLio.Icownic. When it is true,
    ''' PremierePageCalcul opens in the central frame like any other page. When it is false,
    ''' CalculRation runs inside a modal window.
    ''' </summary>
    Private Sub AfficherEcranCalcul(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' The flag is read on every click and not cached, so the branch taken follows its
            ' value at the moment of the click.
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                Dim ecranCalcul As New PremierePageCalcul()
                fraCadreCentral.Navigate(ecranCalcul)
            Else
                Dim ecranCalcul As New CalculRation()
                ' Navigating to pageVide replaces the page shown before the click, and nothing in
                ' this method navigates away from it after the dialog closes, so the frame is left
                ' on pageVide.
                fraCadreCentral.Navigate(pageVide)
                ' Setting Owner to this window keeps the calculation window in front of Accueil,
                ' and WPF minimises and closes it along with its owner.
                Dim ecranCalculDansWindow As New WindowVide With {.Content = ecranCalcul, .Owner = Me}
                ' InitCalcul on the window and InitParent on the page both run before ShowDialog,
                ' because ShowDialog blocks until the window closes and any setup placed after it
                ' would only run once the calculation is gone.
                ecranCalculDansWindow.InitCalcul()
                ecranCalcul.InitParent(ecranCalculDansWindow)
                ' The handler returns only after the user closes the calculation window; an
                ' exception from the setup calls above is caught before any window appears.
                ecranCalculDansWindow.ShowDialog()
            End If
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' This is the only handler in the file bound through a Handles clause, here to
    ''' MNU_SupprimerCalcul.Click.
    ''' </summary>
    Private Sub SupprimerCalcul(sender As Object, e As RoutedEventArgs) Handles MNU_SupprimerCalcul.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenSuppressionCalcul As New PageSuppressionCalcul()
            ' A failure while building PageSuppressionCalcul leaves the frame unchanged, like
            ' every other navigating handler.
            fraCadreCentral.Navigate(FenSuppressionCalcul)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
    Private Sub FicheParamUniteMesure(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim FenParamUniteMesure As New Param_Unite_Mesure()
            fraCadreCentral.Navigate(FenParamUniteMesure)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
#End Region

#Region "Procédures et fonctions"
    Private Sub EnvoieMAJTechniciens(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim EcranEnvoieMAJ As New EnvoieMAJ
            ' Location.TECHNICIEN is used only here; as with TarifEvremex, Init runs after
            ' construction and before Navigate so that the page is configured before it is
            ' displayed.
            EcranEnvoieMAJ.Init(Location.TECHNICIEN)
            fraCadreCentral.Navigate(EcranEnvoieMAJ)
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
#End Region

End Class
