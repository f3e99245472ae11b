' Settles which Param row of the open database describes the current user, then derives the
' session's technician, region, country, branding and access flags from it. RenvoieInfoUserBase
' does most of the work. It upgrades the BASE table columns, creates or picks a Param row, and
' loops through dialogs (DemandeParametresAppli, AfficheChoixTechnicien) until
' CODE_TECHNICIEN_BASE, CODE_REGION_BASE and CODE_PAYS_BASE are usable. It then saves the changes
' and applies ChangerDroitsDAccess. ReappliquerBase rolls the INI settings back to a previous
' database and reruns that function in change-of-base mode. The methods share state only through
' module-level globals and the shared db context, so inserts queued during the loop are saved only
' by the later SubmitChanges.
Imports System.Data.SqlServerCe
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO


Partial Module GestionBase

    ''' <summary>
    ''' Restores the database that was in use before a switch: the name comes from ANCIEN_NOM_BASE,
    ''' the folder and drive from the arguments, and all three are rewritten to the BASE section of
    ''' the INI file so the next start opens the same base.
    ''' </summary>
    Private Sub ReappliquerBase(ByVal ancienRepertoire As String, ByVal ancienDisque As String)
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

        NOM_BASE = ANCIEN_NOM_BASE
        REPERTOIRE_BASE = ancienRepertoire
        DISQUE_BASE = ancienDisque
        WritePrivateProfileString("BASE", "DISQUE_BASE", DISQUE_BASE, NOM_FICHIER_INI)
        WritePrivateProfileString("BASE", "REPERTOIRE_BASE", REPERTOIRE_BASE, NOM_FICHIER_INI)
        WritePrivateProfileString("BASE", "NOM_BASE", NOM_BASE, NOM_FICHIER_INI)
        ' A name ending in sdf or mdf, in any letter case, marks the base as SQL CE; other
        ' extensions leave TYPE_BASE and the SQLCE flag as they were.
        If (UCase(Right(NOM_BASE, 3)) = "SDF" Or UCase(Right(NOM_BASE, 3)) = "MDF") Then
            WritePrivateProfileString("BASE", "TYPE_BASE", "SQLCE", NOM_FICHIER_INI)
            SQLCE = True
        End If
        ' Loads the BASE parameter row, and creates it when SetParamBase reports that none could
        ' be set.
        If (Not BaseViewModel.SetParamBase()) Then
            BaseViewModel.AjouterParamBase()
        End If
        ' changementBase True means that if the user gives up on the parameters and asks for
        ' another base, RenvoieInfoUserBase returns 2 instead of calling ChangerBase.
        RenvoieInfoUserBase(True, False)
    End Sub


    ''' <summary>
    ''' Returns 1 once technician, region and country are valid. Returns 2 when the caller must
    ''' handle missing codes (transfer mode, or change-of-base mode where the user asked for another
    ''' base), and 0 in transfer mode when Param already has rows. When the codes stay missing
    ''' outside those modes, End stops the whole application.
    ''' </summary>
    Public Function RenvoieInfoUserBase(Optional ByVal changementBase As Boolean = False, Optional ByVal transfertBase As Boolean = False) As Integer

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim z As ConfigApplication = ConfigApplication.Instance

        Dim retour As Integer
        Dim toutesRegions As Boolean = False
        Dim utilisateurUnique As Boolean = False
        Dim choixTechnicienFait As Boolean = False

        ' Adds the BASE columns that older databases lack; each ALTER runs only when
        ' ExisteChampDansTable does not find the column, so this block can run on every start.
        If (Not ExisteChampDansTable("BASE", "CODE_APPLICATION_JALVELIO")) Then
            myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN CODE_APPLICATION_JALVELIO int null")
        End If
        If (Not ExisteChampDansTable("BASE", "VERSION")) Then
            myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN VERSION nvarchar(50)")
        End If
        If (Not ExisteChampDansTable("BASE", "VERSION_TEST")) Then
            myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN VERSION_TEST bit NOT NULL DEFAULT 0")
        End If

        If Not ExisteChampDansTable("BASE", "DATE_MAJ_TXT") Then
            myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN DATE_MAJ_TXT DATETIME NULL")
        End If
        If (Not ExisteChampDansTable("BASE", "DATE_MAJ_TECH_TXT")) Then
            myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN DATE_MAJ_TECH_TXT DATETIME NULL")
        End If
        If Not ExisteChampDansTable("BASE", "Date_maj_prod_txt") Then
            myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN Date_maj_prod_txt datetime null")
        End If

        BaseViewModel.VerifierBaseTest()
        BaseViewModel.ValiderBase()
        ValiderTechniciens()
        ' In transfer mode an existing Param set is kept as it is: the function jumps to the end
        ' with retour still 0.
        If transfertBase Then
            Dim req = From par In db.Param Select par
            Dim nbRes = req.Count
            If nbRes <> 0 Then  'pour ne pas écraser le paramétrage qui ce fait avec la base
                GoTo endsub
            End If
        End If

        Dim resultats As List(Of Param)
        Dim requete = From par In db.Param Select par
        ' Each pass re-reads Param, since the dialogs and inserts below change its content; the
        ' loop ends when all three base codes are valid or when the parameter dialog came back
        ' invalid (utilisateurUnique).
        Do
            requete = From par In db.Param Select par
            If requete.Count = 0 Then
                ' With an empty Param table and an INI technician code other than 0 or 2, a row is
                ' built from the technician's first region and that region's first country. An
                ' empty list makes FirstOrDefault return Nothing, so the member access throws; the
                ' exception is only logged, and Param stays empty for the dialog path below.
                If CODE_TECHNICIEN_INI <> 0 And CODE_TECHNICIEN_INI <> 2 Then
                    ' Pour ces techniciens il fait forcement un choix du technicien et region et pays car la base de l'admin n'a pas codetech <>2 ou 0
                    Try
                        Dim nouveauParam As Param = New Param
                        nouveauParam.Code_technicien = CODE_TECHNICIEN_INI
                        Dim listeReg As List(Of RegionTechnicien) = TechnicienRepository.GetListeRegionsByTechnicien(CODE_TECHNICIEN_INI)
                        nouveauParam.Code_region = listeReg.FirstOrDefault.Code_region
                        nouveauParam.Code_pays = RegionRepository.GetListePaysByRegion(nouveauParam.Code_region).FirstOrDefault.Code_pays
                        nouveauParam.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation
                        nouveauParam.Nom = NOM_TECHNICIEN_INI
                        nouveauParam.Centralisation = False
                        db.Param.InsertOnSubmit(nouveauParam)
                        ' Submitted at once so that the re-query sees the new row.
                        db.SubmitChanges()
                        requete = From par In db.Param Select par
                    Catch ex As Exception
                        EcritLog(ex.Message)
                    End Try

                End If
            End If
            ' An INI technician code of 0 always goes through the parameter dialog, even when
            ' Param has rows.
            If requete.Count = 0 Or CODE_TECHNICIEN_INI = 0 Then
                ' utilisateurUnique becomes True when the dialog leaves the parameters invalid,
                ' which also ends the loop.
                utilisateurUnique = Not DemandeParametresAppli()
                requete = From par In db.Param Select par
                If requete.Count = 0 Then
                    ' The initial row is queued only after a valid dialog; it is written by the
                    ' SubmitChanges after the loop.
                    Dim paramInitial As New Param
                    paramInitial.Initialiser(utilisateurUnique)
                    If Not utilisateurUnique Then
                        db.Param.InsertOnSubmit(paramInitial)
                    End If
                End If

            Else
                resultats = requete.ToList
                ' With several rows, a row flagged Utilisateur_unique wins (the first one if more
                ' than one is flagged). With none flagged, the user picks technician, region and
                ' country, and the row matching the three base codes is taken; First throws if no
                ' row matches.
                If resultats.Count > 1 Then
                    If resultats.Where(Function(par) par.Utilisateur_unique.GetValueOrDefault).Select(Function(par) par).Count = 0 Then
                        AfficheChoixTechnicien()
                        PARAM_APPLI = (From par In db.Param
                                       Where par.Code_technicien = CODE_TECHNICIEN_BASE And par.Code_region = CODE_REGION_BASE And par.Code_pays = CODE_PAYS_BASE
                                       Select par).First
                        choixTechnicienFait = True
                    Else
                        PARAM_APPLI = resultats.Where(Function(par) par.Utilisateur_unique.GetValueOrDefault).Select(Function(par) par).First
                        choixTechnicienFait = True
                    End If
                Else
                    PARAM_APPLI = (From par In db.Param Select par).First
                End If
                ' NettoyageUtilisateurs runs only after a choice among several rows, never when
                ' Param held a single row.
                If choixTechnicienFait Then
                    NettoyageUtilisateurs()
                End If


                ' SetUserInfo fills the base codes from the chosen row; if one is still unusable,
                ' for example CODE_REGION_BASE = -1, the dialog is shown again before the loop
                ' test.
                PARAM_APPLI.SetUserInfo()
                If (CODE_PAYS_BASE <= 0 Or CODE_REGION_BASE = -1 Or CODE_TECHNICIEN_BASE = 0) Then
                    utilisateurUnique = Not DemandeParametresAppli()
                End If
            End If
        Loop Until CODE_TECHNICIEN_BASE > 0 And CODE_REGION_BASE <> -1 And CODE_PAYS_BASE > 0 Or utilisateurUnique
        ' Country is tested here with = 0, while the loop accepted only values above 0, so a
        ' negative country that left the loop through utilisateurUnique is not treated as missing
        ' here.
        If CODE_TECHNICIEN_BASE = 0 Or CODE_REGION_BASE = -1 Or CODE_PAYS_BASE = 0 Then
            If transfertBase Then
                retour = 2
                GoTo endsub
            End If

            MsgBox(Traduire("Impossible de continuer si vous ne renseignez pas le client, le pays et le technicien.", False, False, ""), vbOKOnly, Nothing)
            ' Answering No, or Yes outside change-of-base mode, reaches End and stops the process;
            ' after ChangerBase succeeds, the message asks for a restart to use the new choice.
            If MsgBox(Traduire("Voulez-vous ouvrir une autre base ?", False, False, ""), vbYesNo, Nothing) = MsgBoxResult.Yes Then
                If changementBase = True Then
                    retour = 2
                    GoTo endsub
                Else
                    If ChangerBase("") Then
                        MsgBox(Traduire("Le programme doit être fermé, relancez-le pour valider votre nouveau choix.", False, False, ""), vbOKOnly, Nothing)

                    End If
                End If
            End If
            End
        Else

            ' Saves queued changes such as the initial Param row. On failure, all pending inserts,
            ' deletes and updates are dropped and the base is reopened, so later queries see only
            ' committed data.
            If Not transfertBase Then  'si premiere connexion technicien apres la mise à jour 2013 regroupement des tables params et techniciens
                Try
                    db.SubmitChanges()
                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                    DiscardInsertsAndDeletes()
                    DiscardUpdates()
                    OpenBaseCaltalin(False)
                End Try
                VerifierSchema(False)
                Dim szr As New GestionMAJDonnees
                szr.VerifierMAJTechnicien(True)

                VerifierChangementRegion()  'suite bug sur region disparu'

                ChangerDroitsDAccess()

                ' Re-read after the checks above, which can change Param; First throws if no row
                ' matches the three codes.
                PARAM_APPLI = (From par In db.Param Where par.Code_technicien = CODE_TECHNICIEN_BASE And par.Code_region = CODE_REGION_BASE And par.Code_pays = CODE_PAYS_BASE Select par).First
                Dim logo As String = LOGO_SOCIETE
                Dim societeTemp As String = SOCIETE
                Dim nomAppliTemp As String = NOM_APPLI
                ' A stored Code_presentation sets the logo when it differs from the current one.
                ' With none stored and a Logo different from LOGO_SOCIETE, the row's Logo is
                ' applied through the INI route and the resulting Code_presentation is saved, so
                ' the next start takes the first branch.
                If Not IsNothing(PARAM_APPLI.Code_presentation) Then
                    If PARAM_APPLI.Code_presentation <> GestionInterfaces.ApplicationJalveLio.Code_presentation Then
                        GestionInterfaces.InitLogoParCodePresentation(PARAM_APPLI.Code_presentation)
                    End If
                Else
                    If PARAM_APPLI.Logo <> LOGO_SOCIETE Then
                        LOGO_SOCIETE = PARAM_APPLI.Logo
                        GestionInterfaces.InitLogoParIni()
                        PARAM_APPLI.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation
                        Try
                            db.SubmitChanges()
                        Catch ex As Exception
                            GestionApplication.EcritLog(ex.Message)
                            OpenBaseCaltalin(False)
                        End Try
                    End If
                End If

                ' The default brand is the code found for LOGO_SOCIETE among MARQUE codes; Val
                ' turns a missing or non-numeric result into 0, which falls back to code 1 with
                ' the translated generic label.
                CODE_MARQUE_DEFAUT = CInt(Val(RenvoieCode(LOGO_SOCIETE, "MARQUE", "", "", False, True)))
                If CODE_MARQUE_DEFAUT <> 0 Then
                    MARQUE_DEFAUT = LOGO_SOCIETE
                Else
                    CODE_MARQUE_DEFAUT = 1
                    MARQUE_DEFAUT = Traduire("GENERIQUE", False, False, "")
                End If
                ' Centralisation is nullable; Nothing counts as False.
                If Not IsNothing(PARAM_APPLI.Centralisation) Then
                    CENTRALISATION = PARAM_APPLI.Centralisation
                Else
                    CENTRALISATION = False
                End If
            End If
            retour = 1
        End If

endsub:
        Return retour

    End Function

    ''' <summary>
    ''' Derives session rights by comparing the base technician with the INI technician:
    ''' CEST_MA_BASE is True only when both codes are equal, and the regional and national
    ''' responsibility flags require it.
    ''' </summary>
    Public Sub ChangerDroitsDAccess()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' An empty base name falls back to the INI name, and the warning appears only when both
        ' names are empty.
        If NOM_TECHNICIEN_BASE = "" Then
            NOM_TECHNICIEN_BASE = NOM_TECHNICIEN_INI
        End If
        If NOM_TECHNICIEN_BASE = "" Then
            MsgBox(Traduire("Il serait bon de renseigner un nom de technicien correct dans le paramétrage de l'application !", False, False, ""), vbOKOnly, Nothing)
        End If
        If NOM_TECHNICIEN_BASE = "" Then
            NOM_TECHNICIEN_BASE = NOM_TECHNICIEN_INI
        End If

        CEST_MA_BASE = (CODE_TECHNICIEN_BASE = CODE_TECHNICIEN_INI)
        ' ADMINISTRATEUR and SAMIE are only ever set to True here, so a True left by an earlier
        ' call stays; CHERCHEUR is reassigned on each call.
        If TechnicienModel.RenvoieCodeTechnicienAdministrateur() = CODE_TECHNICIEN_INI Then
            ADMINISTRATEUR = True
        End If
        Dim technicienRenvoye As Technicien = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_INI)
        If (Not IsNothing(technicienRenvoye) _
            AndAlso technicienRenvoye.Chercheur) Then
            CHERCHEUR = True
        Else
            CHERCHEUR = False
        End If
        If TechnicienModel.RenvoieCodeTechnicienHelpDesk() = CODE_TECHNICIEN_INI Then
            SAMIE = True
        End If
        ' Application administration is also granted when the open base belongs to the
        ' administrator, even if the INI user is someone else.
        If ADMINISTRATEUR Or DEVELOPPEUR Or TechnicienModel.RenvoieCodeTechnicienAdministrateur() = CODE_TECHNICIEN_BASE Then
            ADMINISTRATEUR_APPLICATION = True
        End If
        EST_RESPONSABLE_REGION = RenvoieEstResponsableRegion(CODE_TECHNICIEN_INI) And CEST_MA_BASE
        EST_RESPONSABLE_NATION = RenvoieEstResponsableNation(CODE_TECHNICIEN_INI) And CEST_MA_BASE
        ' DEVELOPPEUR forces regional responsibility whoever owns the base.
        If DEVELOPPEUR Then
            EST_RESPONSABLE_REGION = True
        End If
        ' Refreshed last so that the window reflects the flags computed above.
        MyMainWindow.Rafraichit()
    End Sub

    ''' <summary>
    ''' Shows the technician choice as a borderless modal window; RenvoieInfoUserBase reads the
    ''' three base codes right after it closes.
    ''' </summary>
    Private Sub AfficheChoixTechnicien()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim ChoixTechnicienForm = New ChoixTechnicien
        Dim win As New WindowVide With {.Content = ChoixTechnicienForm}
        win.WindowStyle = Windows.WindowStyle.None
        win.ShowDialog()

    End Sub
    ''' <summary>
    ''' Opens the parameter entry window modally, passing fini to its Fini property.
    ''' </summary>
    Public Sub AfficheParam(fini As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim f As New SaisiePWD With {.WindowStyle = Windows.WindowStyle.SingleBorderWindow, .Fini = fini}

        f.ShowDialog()
    End Sub
    ''' <summary>
    ''' Brings the schema up to date, then shows the parameter window and returns ParamAppliValide
    ''' as it stands after the window closes; RenvoieInfoUserBase negates this result into
    ''' utilisateurUnique.
    ''' </summary>
    Public Function DemandeParametresAppli() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        EcritLog("AppliqueSchema")
        ' PARAM_BASE is loaded, or created, only when it is not already in memory.
        If IsNothing(PARAM_BASE) Then
            If (Not BaseViewModel.SetParamBase()) Then
                BaseViewModel.AjouterParamBase()
            End If
        End If

        EcritLog(Date.Now.ToLongTimeString)
        Dim renvoyaNothing As Boolean = False
        If File.Exists(NOM_SCHEMA) Then
            GestionApplication.EcritLog("Data schema : " & FileSystem.FileDateTime(NOM_SCHEMA).ToString)
            If Not IsNothing(PARAM_BASE) Then
                GestionApplication.EcritLog("Date maj : " & PARAM_BASE.Date_schema)
            Else
                renvoyaNothing = True
            End If
            ' A schema file dated after Date_schema, or no PARAM_BASE at all, reapplies the whole
            ' schema; otherwise a creation script newer than Date_schema only rebuilds the foreign
            ' keys and records the new date.
            If renvoyaNothing OrElse FileSystem.FileDateTime(NOM_SCHEMA) > PARAM_BASE.Date_schema.Value Then
                AppliqueSchema()
            ElseIf FileSystem.FileDateTime(REP_APPLI + "\" + VersionApplication.GetNomScriptCreation) > PARAM_BASE.Date_schema.Value Then

                SupprimerForeignKeys("", False)
                AjouterForeignKeys("")
                BaseViewModel.MettreAJourDateSchema()
            End If
        Else
            EcritLog("Schema n'existe pas")
        End If
        AfficheParam(False)
        Return ParamAppliValide
    End Function

    ''' <summary>
    ''' Deletes the given region's rows from each table whose definition has type Region. Foreign
    ''' keys are dropped first so the order of deletes between tables does not matter, and they are
    ''' added back even when a delete fails. The first failing delete stops the loop and is only
    ''' logged.
    ''' </summary>
    Public Sub SupprimerDonneesRegion(codeRegion As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        SupprimerForeignKeys("", False)

        Try
            Dim requete = From source In db.TableDefinition Where source.Type_table = CommonEnum.TypeTableDefinition.Region Select source
            Dim listeTablesRegion As List(Of TableDefinition) = requete.ToList
            For Each table In listeTablesRegion
                myBaseConnector.LanceRequete("DELETE from " + table.Nom + " where code_region = " + codeRegion.ToString)
            Next

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

        AjouterForeignKeys("")
    End Sub

End Module
