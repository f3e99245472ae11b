' Holds the main window's menu and button handlers. Most handlers build a page, may call its Init
' with a location or workshop-screen value, and then navigate the central frame fraCadreCentral to
' that page. Every handler first logs its own method name through Logger.EcritFunctionName. The
' body then runs inside a Try whose Catch shows ex.Message and writes ex.ToString to the log. A
' few handlers do the work directly instead of showing a page: ForcerMaj chains three forced
' updates, BasculeEnProduction rewrites the production project file with a new version, and
' QuitterAppli ends the process. The pageVide events forward to the menu handlers with fresh event
' arguments.
Imports System.Data.Linq

Imports iTextSharp.text
Imports iTextSharp.text.pdf


Imports System 
Imports System.IO 
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Input
Imports WinSCP


Partial Public Class Accueil

    Inherits System.Windows.Window

#Region "Menu principal"

    ''' <summary>
    ''' Opens the shared EnvoieMAJ page. The five EnvoieMAJ handlers differ only in the Location
    ''' value passed to Init, which is called before Navigate so the page is set up before it is
    ''' shown.
    ''' </summary>
    Private Sub EnvoieMAJProduitsMondiaux(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New EnvoieMAJ()
            Ecran.Init(Declarations.Location.PRODUITS_MONDIAUX)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same EnvoieMAJ page, set up for Location.MONDIAL.
    ''' </summary>
    Private Sub EnvoieMAJMondiaux(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New EnvoieMAJ()
            Ecran.Init(Declarations.Location.MONDIAL)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the Assistance page, which needs no Init call.
    ''' </summary>
    Private Sub MnuAssistanceClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New Assistance()
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same EnvoieMAJ page, set up for Location.NATIONAL.
    ''' </summary>
    Private Sub EnvoieMAJNationaux(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New EnvoieMAJ()
            Ecran.Init(Declarations.Location.NATIONAL)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same EnvoieMAJ page, set up for Location.REGIONAL.
    ''' </summary>
    Private Sub EnvoieMAJRegionaux(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New EnvoieMAJ()
            Ecran.Init(Declarations.Location.REGIONAL)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same EnvoieMAJ page, set up for Location.TECHNICIENS_REGIONAUX.
    ''' </summary>
    Private Sub EnvoieMAJRegionauxTechnicien(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New EnvoieMAJ()
            Ecran.Init(Declarations.Location.TECHNICIENS_REGIONAUX)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the forced updates in sequence on the calling thread: regional data, then regional
    ''' technicians, both for CODE_REGION_BASE, then GestionMAJDonnees.VerifierMAJTxt. An exception
    ''' in one step skips the steps after it and lands in the Catch below.
    ''' </summary>
    Private Sub ForcerMaj(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Created first but used only as the last step, after both regional updates have run.
            Dim Gestion As New GestionMAJDonnees
            Dim MAJRegion As New VerifierMAJRegionaux(CODE_REGION_BASE)
            MAJRegion.ForcerMaj()
            Dim MAJTechniciensRegion As New VerifierMAJTechniciensRegionaux(CODE_REGION_BASE)
            MAJTechniciensRegion.ForcerMaj()
            Gestion.VerifierMAJTxt()
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ForcerMaj, this shows the ForcerMAJ page and lets the user drive the update from
    ''' there.
    ''' </summary>
    Private Sub ForcerMajDeveloppeur(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New ForcerMAJ()
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' ImporterFichierMAJ is never navigated to; the import starts at once through LancerImport.
    ''' </summary>
    Private Sub ImporterFichier(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New ImporterFichierMAJ()
            Ecran.LancerImport()
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Takes no event arguments and only delegates to GestionApplication.CreerArbreAppuis, with the
    ''' usual log-and-show error handling.
    ''' </summary>
    Private Sub FicheCreeArbreAppuis()
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Call GestionApplication.CreerArbreAppuis()
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the MAJAppuis page without any Init call.
    ''' </summary>
    Private Sub FicheEnvoieMAJAppuis()
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New MAJAppuis()
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub


#End Region

#Region "Menu Fichier"

    ''' <summary>
    ''' Opens the extraction page only after a live query against the central database succeeds. The
    ''' same connection object is then handed to the page.
    ''' </summary>
    Private Sub FichierExtraction(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try

            ' GestionBase.ConnecterSQL returns the data context, of type Basesandeasy, that is
            ' tested and passed on below.
            Dim TB_SandeasyNetWork As Basesandeasy = GestionBase.ConnecterSQL

            Try
                ' Forces a round trip to the database. The row read is not used further, but any
                ' connection failure throws here and reaches the inner Catch.
                Dim PremiereEpuisette As Epuisette = (From ep In TB_SandeasyNetWork.Epuisette).FirstOrDefault

                ' A Nothing context would already have made the query above throw, so that case
                ' also ends in the inner Catch with the same message.
                If Not IsNothing(TB_SandeasyNetWork) Then

                    Dim Ecran As New ExtractionEpuisette()
                    ' The page receives the already connected context instead of opening its own.
                    Ecran.Init(TB_SandeasyNetWork)
                    fraCadreCentral.Navigate(Ecran)
                Else
                    MsgBox(Traduire("Impossible de se connecter à la base centrale, vérifiez votre connexion !"))
                End If
            Catch ex2 As Exception
                ' This inner Catch shows the translated connection message but does not call
                ' EcritLog, so these failures leave no log entry.
                MsgBox(Traduire("Impossible de se connecter à la base centrale, vérifiez votre connexion !"))
            End Try
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Shows the MotDePasse page.
    ''' </summary>
    Private Sub FichierMotDePasse(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New MotDePasse()
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new production project file by combining three parts: the production file up to its
    ''' &lt;ApplicationVersion&gt; line, a new version line, and the test project's lines after its
    ''' own &lt;ApplicationVersion&gt; line. The user confirms before anything is read.
    ''' </summary>
    Private Sub BasculeEnProduction(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            If MsgBox("On bascule la version de test en version de production ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Return
            End If
            Dim Version_test_bbProj, Prod_vbproj, Prod_vbproj2, VersionDeProd, Version As String
            Dim Point, V, Numero As Integer

            ' All three paths are relative to the current working directory. Prod_vbproj2 is a
            ' temporary output that is later swapped in place of Prod_vbproj.
            Version_test_bbProj = "..\..\CaltalinTest.vbproj"
            Prod_vbproj = "..\..\..\SandeasyNet\Caltalin.vbproj"
            Prod_vbproj2 = "..\..\..\SandeasyNet\Caltalin.vbproj2"


            Using Version_test As New System.IO.StreamReader(Version_test_bbProj)
                Using Caltalin As New System.IO.StreamReader(Prod_vbproj)
                    Using Caltalin2 As New System.IO.StreamWriter(Prod_vbproj2)

                        Dim TXT As String = ""

                        ' Copies production lines until the first one containing
                        ' <ApplicationVersion>. That line is not written and stays in TXT. If no
                        ' line matches, TXT ends as the last line read, or stays empty for an
                        ' empty file, and the test at 223 fails.
                        While Caltalin.EndOfStream = False
                            TXT = Caltalin.ReadLine
                            If TXT.Contains("<ApplicationVersion>") = False Then
                                Caltalin2.WriteLine(TXT)
                            Else
                                Exit While
                            End If

                        End While
                        If TXT.Contains("<ApplicationVersion>") Then
                            ' Trouver la ligne qui contient la ligne de version de la version de test
                            While (Version_test.EndOfStream = False)
                                ' Skips the test project's lines up to and including its version
                                ' line. Nothing before that line is copied from the test file.
                                TXT = Version_test.ReadLine
                                If TXT.Contains("<ApplicationVersion>") Then
                                    Exit While
                                End If
                            End While
                            If TXT.Contains("<ApplicationVersion>") Then


                                'On lit la ligne et on trouve le numéro de version
                                Point = InStr(TXT, ">") + 1
                                ' Point is the position just after the first ">" and V is the
                                ' length up to the next "<", so Version is the text between the
                                ' tags.
                                V = InStr(Mid(TXT, Point), "<") - 1
                                Version = Mid(TXT, Point, V)
                                Point = InStrRev(Version, ".") - 1
                                V = InStrRev(Version, ".", Point - 1)
                                Numero = CInt(Val(Mid(Version, V + 1, Point - V)))
                                VersionDeProd = Mid(Version, 1, V) & (Numero + 1) & ".0"
                                ' InputBox returns "" on Cancel, so cancelling only prompts again.
                                ' The loop ends only on a non-empty value that the user then
                                ' confirms with Yes.
                                Do
                                    Version = InputBox("Indiquez le nouvelle version de prod : ", , VersionDeProd)
                                Loop Until Version <> "" AndAlso MsgBox("La version de prod sera " & Version & ", est-ce correct ?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
                                VersionDeProd = Version

                                'On COPIE LA VERSION DU TEST DANS LE FICHIER DE PROD.
                                Caltalin2.WriteLine("<ApplicationVersion>" & VersionDeProd & "</ApplicationVersion>")

                                'On termine le fichier
                                While Version_test.EndOfStream = False
                                    ' The rest of the new file comes from the test project, not
                                    ' from production. Everything after the version line therefore
                                    ' follows the test project's content.
                                    TXT = Version_test.ReadLine
                                    Caltalin2.WriteLine(TXT)
                                End While

                                ' The streams are closed explicitly so that File.Replace can move
                                ' the files. The later Dispose calls from the Using blocks act on
                                ' streams that are already closed.
                                Caltalin2.Close()
                                Caltalin.Close()
                                Version_test.Close()
                                ' Swaps the temporary file into Prod_vbproj and keeps the previous
                                ' content as Prod_vbproj & "_old". The temporary file does not
                                ' remain afterwards.
                                System.IO.File.Replace(Prod_vbproj2, Prod_vbproj, Prod_vbproj & "_old")
                                MsgBox("Bascule terminée, vous pouvez générer la solution de prod !")
                            Else
                                ' At this point the temporary file holds only the production
                                ' header and is not swapped in.
                                MsgBox("Problème de lecture du projet de test, impossible de trouver la ligne <ApplicationVersion> !")
                            End If
                        Else
                            MsgBox("Problème de lecture du projet de prod, impossible de trouver la ligne <ApplicationVersion> !")
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub
#Region "FichierMAJ"

    ''' <summary>
    ''' Shows the DemandeCentralisation page.
    ''' </summary>
    Private Sub FichierDemandeCentralisation(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New DemandeCentralisation()
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the automatic archiving parameters page.
    ''' </summary>
    Private Sub FichierArchivageAutomatique(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New Param_Archivage_Automatique()
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

#End Region

#End Region

#Region "Fiches d'atelier"

    ''' <summary>
    ''' The three workshop handlers share the ITKEpuisette page. Each passes a different
    ''' EcranAtelier value to Init before navigating.
    ''' </summary>
    Private Sub FicheEpuisette(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New ITKEpuisette()
            Ecran.Init(Declarations.EcranAtelier.Epuisette)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same ITKEpuisette page, set up for EcranAtelier.Evremex.
    ''' </summary>
    Private Sub FicheEvremex(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New ITKEpuisette()
            Ecran.Init(Declarations.EcranAtelier.Evremex)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same ITKEpuisette page, set up for EcranAtelier.ITK.
    ''' </summary>
    Private Sub FicheITK(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New ITKEpuisette()
            Ecran.Init(Declarations.EcranAtelier.ITK)
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns False without side effects while ParcourirProjet is True, or when the user answers
    ''' No. Otherwise it sends the log, runs the closing steps and reaches the End statement, which
    ''' stops the process. End also runs after an exception is caught, so the function never returns
    ''' True.
    ''' </summary>
    Public Function QuitterAppli() As Boolean
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            If ParcourirProjet Then
                Return False
            End If
            ' The log is sent before the confirmation prompt, so it is sent even when the user
            ' then declines to quit.
            EnvoieLog()
            If Not ParcourirProjet Then
                If MsgBox(Traduire("Êtes-vous sûr de vouloir quitter ?" & " "), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Return False
                End If
            End If
            ' Centralisation closing runs before the cloud backup. If it throws, the backup is
            ' skipped, but the process still ends.
            GestionCentralisation.BeforeApplicationClosed()
            CreerBackupCloud()
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
        End
    End Function

    ''' <summary>
    ''' The Boolean result is ignored, since a True outcome never returns and a False one simply
    ''' leaves the window open.
    ''' </summary>
    Private Sub ImgQuitterMouseDown(ByVal Sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            QuitterAppli()
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the display-order parameters page.
    ''' </summary>
    Private Sub FicheParamOrdreAffichage(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New Param_Ordre_Affichage()
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the APropos page.
    ''' </summary>
    Private Sub AProposeAffichage(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim Ecran As New APropos
            fraCadreCentral.Navigate(Ecran)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the wait cursor only while ChangerTitle runs. ChangerTitle catches its own errors, so
    ''' the Arrow line is still reached.
    ''' </summary>
    Private Sub InitialiserFormPrincipal()
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            'Afficher le sablier
            Mouse.OverrideCursor = Windows.Input.Cursors.Wait

            ChangerTitle()

            Mouse.OverrideCursor = Windows.Input.Cursors.Arrow
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the title from the global settings. Example layout: NOM_APPLI, four spaces,
    ''' "(REPERTOIRE_BASE\NOM_BASE - NOM_TECHNICIEN_BASE)", " - ", then the region name.
    ''' VERSION_TEST takes priority, so the local-version suffix is added only when it is False.
    ''' </summary>
    Public Sub ChangerTitle()
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Title = NOM_APPLI & "    (" & REPERTOIRE_BASE & "\" & NOM_BASE & " - " & NOM_TECHNICIEN_BASE & ")"
            ' Appends the text returned by GestionDonnees.RenvoieNom for CODE_REGION_BASE with the
            ' "REGION" argument.
            Title &= " - " & GestionDonnees.RenvoieNom(CODE_REGION_BASE, "REGION", "", "", "", False, True, False, "")
            If VERSION_TEST = True Then
                Title &= " - VERSION DE TEST "
            Else
                If MAJ_LOCALE Then
                    Title &= " - (" & Traduire("Version locale") & ")"
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub


    'Fiche à vide
    Private Sub BtnCalculClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passes its own sender and event arguments straight on to AfficherEcranCalcul.
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            AfficherEcranCalcul(sender, e)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    'Fiche à vide
    Private Sub BtnEleveurClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passes its own sender and event arguments straight on to FicheParamEleveur.
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            FicheParamEleveur(sender, e)
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' pageVide events carry no arguments, so this handler and the ones below build an empty
    ''' RoutedEventArgs and call the matching menu handler. Here Me is the sender.
    ''' </summary>
    Private Sub PageVideBtnEleveurClick() Handles pageVide.BtnEleveurClick
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            FicheParamEleveur(Me, New System.Windows.RoutedEventArgs())
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnProduitClick() Handles pageVide.BtnProduitClick
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Forwards to the technician product parameters handler, with Me as sender.
            FicheParamProduitTechnicien(Me, New System.Windows.RoutedEventArgs())
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnProduitMondialClick() Handles pageVide.BtnProduitMondialClick
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' The matching menu item, not Me, is passed as sender. The three product-level
            ' handlers follow this same pattern.
            FicheParamProduitMondial(MNU_ProduitsMondiaux, New System.Windows.RoutedEventArgs())
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnProduitNationalClick() Handles pageVide.BtnProduitNationalClick
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Same forwarding, with MNU_ProduitsNationaux as sender.
            FicheParamProduitNational(MNU_ProduitsNationaux, New System.Windows.RoutedEventArgs())
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnProduitRegionalClick() Handles pageVide.BtnProduitRegionalClick
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Same forwarding, with MNU_ProduitsRegionaux as sender.
            FicheParamProduitRegional(MNU_ProduitsRegionaux, New System.Windows.RoutedEventArgs())
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnTransfertClick() Handles pageVide.BtnTransfertProduitClick
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Same forwarding to the product transfer handler, with MNU_Transfert as sender.
            FicheTransfertProduits(MNU_Transfert, New System.Windows.RoutedEventArgs())
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

    Private Sub PageVideBtnRationClick() Handles pageVide.BtnRationClick
        Logger.EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Goes through BtnCalculClick rather than calling AfficherEcranCalcul directly, so the
            ' call is logged at both levels and wrapped in two Catch blocks.
            BtnCalculClick(Me, New System.Windows.RoutedEventArgs())
        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.ToString)
        End Try
    End Sub

End Class
