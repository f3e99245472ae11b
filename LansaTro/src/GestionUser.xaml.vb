' Three WPF code-behind classes. RecuperationMAJ imports a list of update text files into the base
' on a BackgroundWorker. InitBase must run first, because it drops the foreign keys. Once the
' window has rendered, the worker works out each file's folder from its table category, imports
' the file and reports a display label. It then deletes orphan rows, restores the foreign keys,
' runs the automatic product update and closes the window. SendMail only loads and translates its
' view. AlarmPwd shows a code and, on OK, records password-warning settings in the INI file.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Navigation

Public Class RecuperationMAJ


    Private _nomPays As String
    Private _nomMondial As String

    ' Les regions dont on veut recuperer infos
    Private _listeRegion As List(Of ParamRegion)

    ''' <summary>
    ''' Passed unchanged as the onForce argument of every RecupereFichierTexte call.
    ''' </summary>
    Private _onForce As Boolean

    Public Property nomPays() As String
        Get
            Return _nomPays
        End Get
        Set(ByVal value As String)
            _nomPays = value
        End Set
    End Property


    Public Property nomMondial() As String
        Get
            Return _nomMondial
        End Get
        Set(ByVal value As String)
            _nomMondial = value
        End Set
    End Property


    ''' <summary>
    ''' Les regions dont on veut recuperer infos
    ''' </summary>
    Public Property listeRegion() As List(Of ParamRegion)
        Get
            Return _listeRegion
        End Get
        Set(ByVal value As List(Of ParamRegion))
            _listeRegion = value
        End Set
    End Property

    Public Property onForce() As Boolean
        Get
            Return _onForce
        End Get
        Set(ByVal value As Boolean)
            _onForce = value
        End Set
    End Property

    ''' <summary>
    ''' File names without extension; each is looked up as name &amp; ".TXT", and the count sets the
    ''' initial progress maximum.
    ''' </summary>
    Private _listeFichiers As List(Of String)

    Public Property listeFichiers() As List(Of String)
        Get
            Return _listeFichiers
        End Get
        Set(ByVal value As List(Of String))
            _listeFichiers = value
        End Set
    End Property


    ''' <summary>
    ''' When True, every file is read straight from the TypeMAJ folder, bypassing the
    ''' parameter/national/regional routing.
    ''' </summary>
    Private recuperationEleveur As Boolean = False

    ''' <summary>
    ''' Liste des tables à récuper 
    ''' </summary>
    Dim nomTable As List(Of String)

    ''' <summary>
    ''' Single worker for the window; its handlers are attached in RecuperationMAJContentRendered.
    ''' </summary>
    Dim worker As BackgroundWorker = New BackgroundWorker

    Public Property TypeMAJ As ITypeMAJ


    ''' <summary>
    ''' Assigns only TypeMAJ; folder names, regions and the file list stay unset.
    ''' </summary>
    Public Sub New(ByVal typeMaj As ITypeMAJ)

        InitializeComponent()
        TraduireForm(Me)
        Me.TypeMAJ = typeMaj
    End Sub

    ''' <summary>
    ''' MAJ de produits SND
    ''' </summary>
    Public Sub New(ByVal typeMaj As ITypeMAJ, sousDossierMondial As String, pays As String, listeRegions As List(Of ParamRegion), onForce As Boolean, fichiers As List(Of String), Optional recuperationEleveur As Boolean = False)

        InitializeComponent()
        TraduireForm(Me)
        ' pays is the folder for national tables, sousDossierMondial the folder for parameter and
        ' technician tables, and listeRegions gives one folder per region for all other tables.
        nomPays = pays
        nomMondial = sousDossierMondial
        listeRegion = listeRegions
        Me.onForce = onForce
        listeFichiers = fichiers
        Me.recuperationEleveur = recuperationEleveur
        Me.TypeMAJ = typeMaj
    End Sub

    ''' <summary>
    ''' MAJ de produits regionaux ou autres
    ''' </summary>
    Public Sub New(ByVal typeMaj As ITypeMAJ, sousDossierMondial As String, onForce As Boolean, fichiers As List(Of String), Optional recuperationEleveur As Boolean = False)

        InitializeComponent()
        TraduireForm(Me)
        ' With no pays, national tables resolve to a path with an empty country segment, and
        ' regional tables are skipped because listeRegion stays Nothing.
        nomMondial = sousDossierMondial
        Me.onForce = onForce
        listeFichiers = fichiers
        Me.recuperationEleveur = recuperationEleveur
        Me.TypeMAJ = typeMaj
    End Sub

    Public Sub New()


        InitializeComponent()
        TraduireForm(Me)

    End Sub

    ''' <summary>
    ''' Returns False when SupprimerForeignKeys fails, and the caller should then not show the
    ''' window. WorkerDoWorkMAJ calls AjouterForeignKeys at its end, so the two form a pair.
    ''' </summary>
    Public Function InitBase() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ChangerIconeApplication(Me)
        ' The title reads NOM_APPLI    (REPERTOIRE_BASE\NOM_BASE - NOM_TECHNICIEN_BASE), then " -
        ' " and the name of region CODE_REGION_BASE, with a test suffix when VERSION_TEST is set.
        Me.Title = NOM_APPLI & "    (" & REPERTOIRE_BASE & "\" & NOM_BASE & " - " & NOM_TECHNICIEN_BASE & ")"
        Me.Title += " - " & RenvoieNom(CODE_REGION_BASE, "REGION")
        If VERSION_TEST Then
            Me.Title += " - VERSION DE TEST "
        End If

        EcritLog("Supprimer foreign keys")
        OpenBaseCaltalin(False)
        If Not SupprimerForeignKeys() Then
            MsgBox(Traduire("La base est ouverte dans une autre application, la mise à jour des données ne peut être faite. ") &
               Traduire("Réessayez plus tard en relançant l'application."))
            Return False
        End If
        Return True

    End Function


    Private Sub RecuperationMAJContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered


        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ucProgressBar.NettoyerProgressBar()
        ucProgressBar.SetPatience(Traduire("Patience, mise à jour en cours..."))
        ' The maximum starts at one step per file; WorkerProgressChanged may replace it once
        ' product-update lists exist.
        ucProgressBar.SetMax(listeFichiers.Count)

        worker.WorkerReportsProgress = True
        AddHandler worker.DoWork, AddressOf WorkerDoWorkMAJ
        AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
        AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted

        worker.RunWorkerAsync()



    End Sub

    ''' <summary>
    ''' Runs on the worker thread and hands the same worker to MajProduitsAtomatique, so its
    ''' progress goes through WorkerProgressChanged too.
    ''' </summary>
    Private Sub WorkerDoWorkMAJProduits()

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ChangerCultureInfo()

        Dim majAt As New MajProduitsAtomatique(worker)
        majAt.LancerMajProduit()


    End Sub

    Private Sub WorkerDoWorkMAJ(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ChangerCultureInfo()
        ' Reports 0 with no user state, so the bar starts empty before any file is read.
        worker.ReportProgress(0)
        Dim nomFichier As String
        Dim reppertoireFichier As String
        ' Example: if RenvoieNomDossier gives "MAJ" and nomMondial is "M1", the parameter table
        ' PRODUIT is read from REP_APPLI\MAJ\M1\PRODUIT.TXT.
        Dim sousRepertoire As String = "\" & TypeMAJ.RenvoieNomDossier
        EcritLog(sousRepertoire)

        Dim gestionMaj As EtatTable = New EtatTable()

        Dim majDo As New GestionMAJDonnees
        Dim i As Integer

        For i = 0 To listeFichiers.Count - 1
            nomFichier = listeFichiers.Item(i)
            ' An exception on one file is logged without a message box; the loop goes on and the
            ' progress step for that file is still reported.
            Try
                If Me.recuperationEleveur Then
                    reppertoireFichier = REP_APPLI & sousRepertoire & "\"
                    ' Dir$ returns "" when the file is absent, so missing files are skipped
                    ' without error.
                    If Dir$(reppertoireFichier & nomFichier & ".TXT") <> "" Then
                        majDo.RecupereFichierTexte(nomFichier, reppertoireFichier, Me.onForce)
                    End If
                Else
                    ' Checks run in order, so a name that counts as a parameter or technician
                    ' table is read from the world folder even if it would also count as national.
                    If gestionMaj.EstUneTableParametres(nomFichier) Or gestionMaj.EstUneTableTechnicien(nomFichier) Then
                        reppertoireFichier = REP_APPLI & sousRepertoire & "\" & Me.nomMondial & "\"

                        If Dir$(reppertoireFichier & nomFichier & ".TXT") <> "" Then 'Dans le cas ou le fichier de mise à jour n'est pas dans le répertoire et donc lors de sa création 
                            majDo.RecupereFichierTexte(nomFichier, reppertoireFichier, Me.onForce)

                            ' Importing TECHNICIEN sets the global VERIFIE_CHANGEMENT_REGION flag.
                            If nomFichier = "TECHNICIEN" Then
                                VERIFIE_CHANGEMENT_REGION = True
                            End If
                        End If
                    ElseIf gestionMaj.EstUneTableNational(nomFichier) Then
                        reppertoireFichier = REP_APPLI & sousRepertoire & "\" & nomPays & "\"
                        If Dir$(reppertoireFichier & nomFichier & ".TXT") <> "" Then 'Dans le cas ou le fichier de mise à jour n'est pas dans le répertoire et donc lors de sa création 
                            majDo.RecupereFichierTexte(nomFichier, reppertoireFichier, Me.onForce)

                            If nomFichier = "TECHNICIEN" Then
                                VERIFIE_CHANGEMENT_REGION = True
                            End If
                        End If
                    Else

                        ' Any other table is regional and is imported once per region from that
                        ' region's folder. Regions whose RegionX is Nothing are skipped, and
                        ' nothing is imported when listeRegion is Nothing.
                        If Not IsNothing(Me.listeRegion) Then
                            For Each regionParam As ParamRegion In Me.listeRegion
                                If Not IsNothing(regionParam.RegionX) Then
                                    reppertoireFichier = REP_APPLI & sousRepertoire & "\" & regionParam.RegionX.Nom & "\"
                                    If Dir$(reppertoireFichier & nomFichier & ".TXT") <> "" Then 'Dans le cas ou le fichier de mise à jour n'est pas dans le répertoire et donc lors de sa création
                                        ' Passes a delete that clears the region's rows and region
                                        ' 0 rows. Example: table T with region code 12 gives
                                        ' "Delete from T where Code_region = 12 Or Code_region =
                                        ' 0". regionParam.Code_region is passed separately.
                                        majDo.RecupereFichierTexte(nomFichier, reppertoireFichier, Me.onForce, True, "Delete from " & nomFichier & " where Code_region = " & regionParam.RegionX.Code_region & " Or Code_region = 0",
                                                                   regionParam.Code_region)
                                    End If
                                End If
                            Next
                        End If
                    End If

                End If

            Catch ex As Exception
                ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try

            ' Only the text shown in the progress header is renamed; nomFichier, used for the
            ' import, is untouched.
            Dim libelleFichier = nomFichier

            ' Replacement is by substring, so a name such as ITK_X would be shown as
            ' PROGRAMMES_ALIMENTAIRES_X; UCase makes each replacement upper case.
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                If (libelleFichier.Contains("EVREMEX")) Then
                    libelleFichier = libelleFichier.Replace("EVREMEX", UCase("Bilan_oligo"))
                End If
                If (libelleFichier.Contains("ITK")) Then
                    libelleFichier = libelleFichier.Replace("ITK", UCase("Programmes_alimentaires"))
                End If
                If (libelleFichier.Contains("ACTION_CALCUL")) Then
                    libelleFichier = libelleFichier.Replace("ACTION_CALCUL", UCase("Effet_zootechnique"))
                End If
                If (libelleFichier.Contains("EOLIA")) Then
                    libelleFichier = libelleFichier.Replace("EOLIA", UCase("Programmes_alimentaires"))
                End If
                If (libelleFichier.Contains("EPUISETTE")) Then
                    libelleFichier = libelleFichier.Replace("EPUISETTE", UCase("TABLE"))
                End If

            End If

            If (libelleFichier.Contains("APPLICATION_JALVELIO")) Then
                libelleFichier = libelleFichier.Replace("APPLICATION_JALVELIO", UCase("solution"))
            End If


            ' i + 1 equals the number of files processed, matching the maximum of
            ' listeFichiers.Count.
            worker.ReportProgress(i + 1, Traduire("Récupération ") & libelleFichier)

        Next

        ' Removes nutrient rows whose regional product no longer exists for the same product code
        ' and region, since regional tables are replaced region by region.
        myBaseConnector.LanceRequete("DELETE from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional not in (select Code_produit_regional from PRODUIT_REGIONAL  where " &
                                     "NUTRIMENT_PRODUIT_REGIONAL.Code_produit_regional = PRODUIT_REGIONAL.Code_produit_regional and NUTRIMENT_PRODUIT_REGIONAL.Code_region =  PRODUIT_REGIONAL.Code_region)")

        ' Removes model buttons that have no MODELE row with the same model code, user region and
        ' user.
        myBaseConnector.LanceRequete("DELETE from MODELE_BOUTON where Code_modele not in (select Code_modele from MODELE  where " &
                                     "MODELE_BOUTON.Code_modele = MODELE.Code_modele and MODELE_BOUTON.Code_region_user =  MODELE.Code_region_user and MODELE_BOUTON.Code_user = MODELE.Code_user)")

        ' The orphan rows are deleted first, so the foreign keys go back on a base where these
        ' child rows all have a parent.
        AjouterForeignKeys()
        OpenBaseCaltalin(False)

        ' Runs after the keys are restored: first the common breeder check, then the automatic
        ' product update, then the base is reopened.
        EleveurViewModel.VerifierEleveurCommun()

        WorkerDoWorkMAJProduits()

        OpenBaseCaltalin(False)

    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the UI thread, so the progress control can be updated
    ''' directly.
    ''' </summary>
    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ucProgressBar.Valide(e.ProgressPercentage) Then
            ' If any of the three global product lists has entries, the maximum becomes their
            ' total. Example: 3 regional + 2 national + 0 national-to-regional gives 5.
            If Not IsNothing(ListeProduitsRegionauxAModifier) AndAlso ListeProduitsRegionauxAModifier.Count > 0 Or
                Not IsNothing(ListeProduitsNationauxAModifier) AndAlso ListeProduitsNationauxAModifier.Count > 0 Or
                Not IsNothing(ListeProduitsNationauxVersRegonauxAModifier) AndAlso ListeProduitsNationauxVersRegonauxAModifier.Count > 0 Then
                EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

                Dim valeur As Integer = 0
                If Not IsNothing(ListeProduitsRegionauxAModifier) Then
                    valeur = valeur + ListeProduitsRegionauxAModifier.Count
                End If
                If Not IsNothing(ListeProduitsNationauxAModifier) Then
                    valeur = valeur + ListeProduitsNationauxAModifier.Count
                End If
                If Not IsNothing(ListeProduitsNationauxVersRegonauxAModifier) Then
                    valeur = valeur + ListeProduitsNationauxVersRegonauxAModifier.Count
                End If

                ucProgressBar.SetMax(valeur)
            End If
        End If

        ucProgressBar.SetPbValue(e.ProgressPercentage)
        ucProgressBar.UpdateEnteteAuto()


        ' File steps carry a label that replaces the automatic header; the initial step carries
        ' none.
        If Not IsNothing(e.UserState) Then
            ucProgressBar.SetEntete(e.UserState.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Closes the window once DoWork ends, whether or not it raised an error.
    ''' </summary>
    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.Close()


    End Sub

End Class


Public Class SendMail
    Private WithEvents navigation As NavigationService
    Private ParentPage As Object

    Public Sub New()

        InitializeComponent()
        TraduireForm(Me)
    End Sub




End Class

Public Class AlarmPwd
    Private ParentPage As Object

    Public Sub New()

        InitializeComponent()
        TraduireForm(Me)
        txtCode.Text = RenvoieNoSerieDd()
        ' With Icownic the warning names ICOWNIC directly; otherwise it uses NOM_APPLI_AFFICHAGE.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            txtAppli.Text = Traduire("Vous ne pourrez plus lancer ICOWNIC sauf si vous obtenez un nouveau mot de passe.")
        Else
            txtAppli.Text = Traduire("Vous ne pourrez plus lancer ") & NOM_APPLI_AFFICHAGE & Traduire(" sauf si vous obtenez un nouveau mot de passe.")
        End If

    End Sub

    Public Sub Init(ByVal page As Object)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ParentPage = page
    End Sub

    Private Sub BtnOkClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If MsgBox(TradSansBase("Avez-vous obtenu ce mot de passe ?"), MsgBoxStyle.YesNo) = vbYes Then
            ' The input box is prefilled with the current MOT_DE_PASSE_SUIVANT; Cancel returns "",
            ' so nothing is written.
            MOT_DE_PASSE_SUIVANT = InputBox(Traduire("Veuillez saisir le prochain mot de passe en respectant les minuscules/majuscules :"), , MOT_DE_PASSE_SUIVANT)

            If MOT_DE_PASSE_SUIVANT <> "" Then
                Dim nomSection As String = "SECURITE"
                Dim cleSection As String = "NEXTPWD"
                ' Stores the password under SECURITE/NEXTPWD and ticks chkAffiche, so the next
                ' block also runs.
                WritePrivateProfileString(nomSection, cleSection, MOT_DE_PASSE_SUIVANT, NOM_FICHIER_INI)
                chkAffiche.IsChecked = True

            End If
        End If
        ' Reached when the user ticked the box or a new password was just saved;
        ' MOT_DE_PASSE_A_SIGNALER is set to NON.
        If chkAffiche.IsChecked Then
            Dim nomSection As String = "SECURITE"
            Dim cleSection As String = "MOT_DE_PASSE_A_SIGNALER"
            WritePrivateProfileString(nomSection, cleSection, "NON", NOM_FICHIER_INI)
        End If

        ' The warning date is written whatever the answers above.
        Dim nomSection2 As String = "SECURITE"
        Dim cleSection2 As String = "DATE_SIGNALEMENT"
        WritePrivateProfileString(nomSection2, cleSection2, DateTime.Now.ToShortDateString(), NOM_FICHIER_INI)
        ' DirectCast requires the control to be hosted directly in a Window and throws otherwise.
        Dim wd = DirectCast(Me.Parent, Window)
        wd.Close()

    End Sub

    ''' <summary>
    ''' The hosting Window is also closed when the control unloads, not only from OK.
    ''' </summary>
    Private Sub AlarmPwd_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim wd = DirectCast(Me.Parent, Window)
        wd.Close()
    End Sub


End Class
