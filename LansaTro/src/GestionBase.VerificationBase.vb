' Database maintenance helpers for the local base: checking whether an index exists, changing a
' column's type, building an emptied copy of the current base file, opening a connection to the
' central base, and the start-up check sequence. VerifierBase is the entry point that chains the
' others in a fixed order: it checks the application type, then the schema and patches, then the
' technician, region and data updates, then validation and the table checks. The routines share
' module-level state such as NOM_BASE, CODE_REGION_BASE, PARAM_BASE and the myBaseConnector/db
' connections, so each one reads and sometimes reassigns these globals.
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq.Mapping
Imports System.Reflection
Imports System.Data.SqlServerCe
Imports System.Windows.Input
Imports ICSharpCode.SharpZipLib.Zip

Partial Module GestionBase


    Function ExisteIndexDansTable(tableNom As String, nomIndex As String) As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ExisteIndexDansTable = False
        Dim req As String
        ' SQLCE picks the catalog to query: INFORMATION_SCHEMA.Indexes on a compact base, or
        ' sys.indexes joined to sys.objects on a server base. Single quotes in both names are
        ' doubled so they stay inside the string literals.
        If SQLCE Then
            req = "Select index_name From INFORMATION_SCHEMA.Indexes where Table_Name = '" & Replace(tableNom, "'", "''") & "' and index_name = '" _
               & Replace(nomIndex, "'", "''") & "'"
        Else
            ' Utilisation de Linq2Sql pour la récupération de la liste des contraintes
            req = "SELECT i.name FROM sys.indexes as i INNER JOIN sys.objects AS o ON o.object_id = i.object_id"
            req = req & " WHERE o.name = '" & Replace(tableNom, "'", "''") & "' and i.name = '" _
             & Replace(nomIndex, "'", "''") & "'"
        End If

        Dim baseDistanteCollection As IList = myBaseConnector.GetAllLignes(req)
        ' The result is True as soon as any returned row has a non-null first column. An empty
        ' result set leaves the initial False.
        For Each element As Object In baseDistanteCollection
            If Not IsDBNull(element.Item(0)) Then
                ExisteIndexDansTable = True
            End If
        Next
    End Function

    Public Function ChangerChamp(ByVal tableNom As String, ByVal nomChamp As String, ByVal typeChamp As String, Optional notNull As Boolean = False, Optional ByVal parDefaut As String = "") As String

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' ATTENTION: pour SQLServer possibilité d'utiliser l'instruction standard alter table ... change colonne, mais cela semble insuffisant :
        ' Il y a des cas de figure où cette instruction peut ne pas marcher. D'ou les déblocages suivants

        Dim requete As String
        Dim result As String = ""


        ' Indexes and the default constraint that use the column are dropped before the ALTER
        ' COLUMN. The Boolean results are ignored, and nothing here recreates the dropped indexes.
        If SupprimerIndexAvecChamp(tableNom, nomChamp) Then
        End If


        If SupprimerDefaultDuChamp(tableNom, nomChamp) Then
        End If

        Try
            requete = "ALTER TABLE " & tableNom & " ALTER COLUMN " & nomChamp & " " & typeChamp

            ' Making a column NOT NULL is done in three steps. It is first altered as nullable,
            ' then existing NULLs are set to 0, then it is altered again as NOT NULL. The second
            ' ALTER would fail on rows that still hold NULL.
            If notNull Then
                myBaseConnector.LanceRequete(requete & " NULL")
                myBaseConnector.LanceRequete("UPDATE " & tableNom & " set " & nomChamp & " = 0 WHERE " & nomChamp & " is NULL")
                requete = requete & " NOT NULL"
            Else
                requete = requete & " NULL"
            End If

            myBaseConnector.LanceRequete(requete)
            ' The returned string only gathers the final ALTER and the optional ADD DEFAULT, each
            ' with a leading space. The intermediate NULL alter and UPDATE are not included.
            ' Example: T, C, int, notNull True, parDefaut 0 returns " ALTER TABLE T ALTER COLUMN C
            ' int NOT NULL ALTER TABLE T ADD DEFAULT ((0)) FOR [C]".
            result = result & " " & requete
            If parDefaut <> "" Then
                requete = "ALTER TABLE " & tableNom & " ADD DEFAULT ((" & parDefaut & ")) FOR [" & nomChamp & "]"
                myBaseConnector.LanceRequete(requete)
                result = result & " " & requete
            End If

        Catch ex As Exception
            ' Any failure is only logged. The caller gets whatever statements had succeeded so
            ' far, and an empty string if the main ALTER failed.
            EcritLog("ERROR! ChangerChamp:" & ex.Message)
        End Try


        Return result
    End Function

    Sub CreerBaseVide()
        Dim requete As String
        Dim choixVider As MsgBoxResult
        Dim indice As Integer
        Dim newBaseName As String
        Dim ancienneBaseName As String
        Dim viderEntieremnt As Boolean
        Dim viderUneRegion As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If MsgBox(TraitementChaines.Traduire("Voulez-vous créer une base vide ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
            Exit Sub
        End If

        ' Boite de dialogue pour savoir si il faut vider entièrement la base ou non
        If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Then
            choixVider = MsgBox(TraitementChaines.Traduire("Voulez-vous qu'elle soit entièrement vidée ? (sinon les produits nationaux seront conservés)", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)
            If choixVider = MsgBoxResult.Cancel Then
                Exit Sub
            Else
                If choixVider = MsgBoxResult.Yes Then
                    viderEntieremnt = True
                End If
            End If
        Else
            If EST_RESPONSABLE_REGION Then
                choixVider = MsgBox(TraitementChaines.Traduire("Voulez-vous qu'elle soit entièrement vidée ? (sinon les produits clients seront conservés)", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)
                If choixVider = MsgBoxResult.Cancel Then
                    Exit Sub
                Else
                    If choixVider = MsgBoxResult.Yes Then
                        viderUneRegion = True
                    End If
                End If
            End If
        End If

        Mouse.OverrideCursor = Cursors.Wait

        ancienneBaseName = NOM_BASE

        ' The copy name drops the last four characters of NOM_BASE (the extension) and adds a
        ' suffix. For example, base.sdf gives base_vide.sdf. If that name already exists, the loop
        ' tries base_vide1.sdf, base_vide2.sdf and so on until Dir returns an empty string.
        newBaseName = Left(NOM_BASE, Len(NOM_BASE) - 4) & "_vide.sdf"
        If Dir(REPERTOIRE_BASE & "\" & newBaseName) <> "" Then
            indice = 0
            Do
                indice = indice + 1
                newBaseName = Left(NOM_BASE, Len(NOM_BASE) - 4) & "_vide" & indice & ".sdf"
            Loop Until Dir(REPERTOIRE_BASE & "\" & newBaseName) = ""
        End If

        ' Copie de la base dans un fichier portant le nom de la base vide
        CloseBaseSandifeed()
        ' The current base is closed before the file copy, and the copy is then opened under
        ' NOM_BASE. Every later delete therefore runs on the copy, and the original file is left
        ' untouched.
        FileCopy(REPERTOIRE_BASE & "\" & NOM_BASE, REPERTOIRE_BASE & "\" & newBaseName)
        ' On ouvre cette nouvelle base pour la vider
        NOM_BASE = newBaseName
        OpenBaseSandifeed(False)

        ' The TABLES_NON_VIDEES list is always emptied. The national, regional and
        ' regional-technician lists are added only for a full wipe. Only the regional and
        ' technician lists are added when a region manager chose to empty the region.
        Dim lesTablesAVider As List(Of TableDefinition) = BaseViewModel.RenvoieListeTables(TypeMAJEnum.TABLES_NON_VIDEES)
        If viderEntieremnt Then
            lesTablesAVider.AddRange(New PrepareMajNational().RenvoieListeTables())
            lesTablesAVider.AddRange(New PrepareMajRegional().RenvoieListeTables())
            lesTablesAVider.AddRange(New PrepareMajTechniciensRegionaux().RenvoieListeTables())
        Else
            If EST_RESPONSABLE_REGION Then
                If viderUneRegion Then
                    lesTablesAVider.AddRange(New PrepareMajRegional().RenvoieListeTables())
                    lesTablesAVider.AddRange(New PrepareMajTechniciensRegionaux().RenvoieListeTables())
                End If
            End If
        End If

        ' The deletes run between SupprimerForeignKeys and AjouterForeignKeys, so the order of the
        ' table list is not constrained by key dependencies.
        SupprimerForeignKeys("", False)

        For Each t As TableDefinition In lesTablesAVider
            requete = "Delete from " & t.Nom
            ' The ELEVEUR row with code 0 is kept because other data refers to it, as the original
            ' comment notes.
            If t.Nom = "ELEVEUR" Then
                ' Pour Eleveur on ne supprime pas l'eleveur 0 car il est utilisé par nacline...
                requete = requete & " where code_eleveur <> 0"
            End If
            myBaseConnector.LanceRequete(requete)
        Next

        ' On vide les tables de paramétrage de Sandifeed
        myBaseConnector.LanceRequete("delete from param")
        myBaseConnector.LanceRequete("delete from param_region")
        myBaseConnector.LanceRequete("delete from etat_maj")
        myBaseConnector.LanceRequete("update base set code_application_jalvelio = null")

        AjouterForeignKeys("")

        ' On compacte la nouvelle base
        CompacterBase(False)

        ' On ferme la nouvelle base
        CloseBaseSandifeed()

        ' L'ancienne base est réouverte
        NOM_BASE = ancienneBaseName
        ' NOM_BASE is restored to the original name and that base is reopened. The application
        ' ends up on the same base it started with, while the emptied copy stays on disk.
        OpenBaseSandifeed(False)

        Mouse.OverrideCursor = Cursors.Arrow

        MsgBox(TraitementChaines.Traduire("Base vide créée !", False, False, "") + " (" & newBaseName & ")", MsgBoxStyle.OkOnly, Nothing)

    End Sub

    Function ConnecterSQL() As Basesandeasy

        Dim MyBaseSandeasy As Basesandeasy
        Dim connectionString As String

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Returns Nothing, after showing a message, in two cases: when CONNEXION_ADSL_OUVERTE is
        ' False, or when building the Basesandeasy connection throws. Callers must check for
        ' Nothing.
        Try
            ' Si connexion adsl pas ouverte, on ne peut pas extraire les epuisettes
            If Not CONNEXION_ADSL_OUVERTE Then
                MsgBox(TraitementChaines.Traduire("Impossible d'extraire les épuisettes si vous n'êtes pas connecté !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return Nothing
            End If

            ' On établit la connection ado avec la base centrale
            connectionString = "Data Source=sqlserver.example\SQLINSTANCE;Initial Catalog=SANDEASY;User ID=<user>;Password=<password>"

            MyBaseSandeasy = New Basesandeasy(connectionString)
            Return MyBaseSandeasy

        Catch ex As Exception
            MsgBox(TraitementChaines.Traduire("Impossible de se connecter à la base centrale, vérifiez votre connexion !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return Nothing
        End Try

    End Function

    Sub VerifierVersionApplication()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim sf = ConfigApplication.Instance

        ' The check runs only when PARAM_BASE is already set. PARAM_BASE is then reloaded and its
        ' application code refreshed before the comparison.
        If Not IsNothing(PARAM_BASE) Then
            PARAM_BASE = BaseViewModel.GetElement
            PARAM_BASE.SetApplicationJalvelio()
            ' A code of 1 under the Icownic configuration, or 2 under the other one, means the
            ' base belongs to the other application. A Nothing code passes the check. If
            ' ChangerBase fails after the error message, End stops the whole process.
            If Not IsNothing(PARAM_BASE.Code_application_jalvelio) AndAlso _
                            ((sf.Icownic AndAlso PARAM_BASE.Code_application_jalvelio = 1) _
                             OrElse (Not sf.Icownic AndAlso PARAM_BASE.Code_application_jalvelio = 2)) Then
                MessageErreurBaseAppli()
                If Not ChangerBase("") Then
                    End
                End If
            End If
        End If

    End Sub

    Sub MessageErreurBaseAppli()
        Dim nomAppli As String
        Dim sf = ConfigApplication.Instance

        ' The name shown in the error message is chosen by the same Icownic flag used in
        ' VerifierVersionApplication.
        If sf.Icownic Then
            nomAppli = "ICOWNIC"
        Else
            nomAppli = "SANDIFEED"
        End If
        MsgBox(NOM_BASE & TraitementChaines.Traduire(" : Impossible d'ouvrir cette base, ce n'est pas une base de l'application ", False, False, "") & nomAppli, MsgBoxStyle.OkOnly, Nothing)

    End Sub

    Function VerifierBase(Optional ByVal transfertBase As Boolean = False, Optional ByVal majEcran As Boolean = False) As Boolean
        Dim gestionMAJ As GestionMAJDonnees

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Envoie du message d'erreur pour indiquer au user qu'il utlise la mauvaise appli ici et que la base ne lui appartient pas
        VerifierVersionApplication()

        ' Verification et création de la base si besoin
        VerifierSchema(False)

        ' Exécution des scripts de patch
        ApplicationPatches(False)

        gestionMAJ = New GestionMAJDonnees

        ' On vérifie le technicien en cas de changement de propriétaire de la base
        If Not transfertBase Then
            gestionMAJ.VerifierMAJTechnicien(False)

            ' Changement de région dans le cas d'un technicien itinérant qui s'est déplacé dans une autre région
            VerifierChangementRegion()

            ChangerDroitsDAccess()

            ' Installation des nouvelles données txt si besoin
            EcritLog("VerifierMAJTxt")
            ' Errors from the forced or text data updates are logged and swallowed, so start-up
            ' continues. MAJ_DONNEES_A_FORCER is cleared only if ForcerMaj completes without
            ' throwing.
            Try
                If MAJ_DONNEES_A_FORCER Then
                    Dim verifierMaj As New VerifierMAJMondiaux
                    verifierMaj.ForcerMaj()
                    MAJ_DONNEES_A_FORCER = False
                End If
                gestionMAJ.VerifierMAJTxt()
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

            ChangerDroitsDAccess()
        End If

        OpenBaseSandifeed(False)

        Dim paramTechnicien As New UsersManager


        ' A failed technician validation returns False before the application name is recorded and
        ' before the version and table checks.
        If Not paramTechnicien.ValiderTechnicien Then
            Return False
        End If

        ' On envoie le nom de l'appliction dans un fichier
        EnregistreNomAppliSandifeed()

        ' Outside developer mode, a test version needs an authorized technician. Before the
        ' application is launched, a refusal ends the process; afterwards, it returns False.
        If Not DEVELOPPEUR Then
            If VERSION_TEST Then
                If Not TechnicienModel.EstVersionTestAutorisee(CODE_TECHNICIEN_INI) Then
                    MsgBox(TraitementChaines.Traduire("La version de test n'est pas autorisée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    If Not APPLICATION_LANCEE Then
                        End
                    Else
                        Return False
                    End If
                End If
            End If

        End If

        EcritLog("VerificationTables")
        ' Verification des différentes tables
        VerificationTables()

        ' OK
        Return True
    End Function

    Sub VerifierChangementRegion()
        Dim codeNouvelleRegion As Integer
        Dim lstCodeRegionsClient As List(Of Integer)
        Dim nouveauCodeRegion As Integer
        Dim codeProprietaire As String

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' The check runs only while VERIFIE_CHANGEMENT_REGION is set. The flag is cleared
            ' after the Try block, whether the move succeeded, failed or was not needed.
            If VERIFIE_CHANGEMENT_REGION Then
                codeNouvelleRegion = CODE_REGION_BASE
                lstCodeRegionsClient = (From region As RegionTechnicien In db.RegionTechnicien
                                        Where region.Code_technicien = CODE_TECHNICIEN_BASE
                                        Select region.Code_region).ToList
                ' The base's region is valid when it appears among the technician's
                ' RegionTechnicien rows. Otherwise the first listed region becomes the new one. An
                ' empty list makes the indexing throw, and the catch then logs the error.
                If Not lstCodeRegionsClient.Contains(CODE_REGION_BASE) Then
                    ' Une région n'est pas coherent avec le code technicien
                    EcritLog("Propriétaire ou client changé")
                    nouveauCodeRegion = lstCodeRegionsClient(0)
                    ' On verifie que le technicien est définit dans le Param et on le modifie si besoin
                    Dim parTechnicien = (From par As Param In db.Param
                                                          Where par.Code_technicien = CODE_TECHNICIEN_BASE _
                                                            AndAlso par.Code_region = nouveauCodeRegion _
                                                            AndAlso par.Code_pays = CODE_PAYS_BASE).SingleOrDefault
                    ' When no Param row exists for the new region, the old row is deleted and
                    ' submitted first. A copy with the new region code is then inserted and
                    ' submitted separately.
                    If IsNothing(parTechnicien) Then
                        Dim oldParam As Param = (From par As Param In db.Param
                                       Where par.Code_technicien = CODE_TECHNICIEN_BASE _
                                         AndAlso par.Code_region = CODE_REGION_BASE _
                                         AndAlso par.Code_pays = CODE_PAYS_BASE).SingleOrDefault
                        db.Param.DeleteOnSubmit(oldParam)
                        db.SubmitChanges()
                        Dim newPar As New Param
                        newPar.CopyFrom(oldParam)
                        newPar.Code_region = nouveauCodeRegion
                        db.Param.InsertOnSubmit(newPar)
                        db.SubmitChanges()
                    End If
                    Dim parRegion As ParamRegion = (From par As ParamRegion In db.ParamRegion
                                                    Where par.Code_region = nouveauCodeRegion).SingleOrDefault
                    ' A ParamRegion row is created for the new region if missing, seeded with a
                    ' fixed initial update date.
                    If IsNothing(parRegion) Then
                        ' Ajout éventuel du paramRegion 
                        parRegion = New ParamRegion
                        parRegion.Code_region = nouveauCodeRegion
                        parRegion.Date_maj_region_txt = New Date(2010, 1, 1)
                        db.ParamRegion.InsertOnSubmit(parRegion)
                        db.SubmitChanges()
                    End If
                    ' On change le code de region du param ET de la base
                    CODE_REGION_BASE = nouveauCodeRegion
                    EcritLog("Client changée")
                    ' on débloque les bases appartenant à un autre technicien de la même région
                    Dim lstParams As List(Of Param) = (From par In db.Param Select par).ToList
                    For Each par In lstParams
                        par.Utilisateur_unique = False
                        db.SubmitChanges()
                    Next

                    Dim newPDA As Param = (From par As Param In db.Param
                                          Where par.Code_technicien = CODE_TECHNICIEN_BASE _
                                            AndAlso par.Code_region = CODE_REGION_BASE _
                                            AndAlso par.Code_pays = CODE_PAYS_BASE
                                          Select par).SingleOrDefault
                    newPDA.Date_envoi_centralisation = Nothing
                    newPDA.Utilisateur_unique = True
                    db.SubmitChanges()

                    ' On efface toutes les données de l'ancienne région
                    ChangeCodeUserBase(CODE_TECHNICIEN_BASE, codeNouvelleRegion, CODE_PAYS_BASE, False)
                    If codeNouvelleRegion <> CODE_REGION_BASE Then
                        SupprimerDonneesRegion(codeNouvelleRegion)
                    End If
                    ' on affecte le PARAM_APPLI
                    PARAM_APPLI = Nothing
                    ' PARAM_APPLI is reloaded from db so it points to the Param row that matches
                    ' the new region.
                    PARAM_APPLI = (From par As Param In db.Param _
                        Where par.Code_technicien = CODE_TECHNICIEN_BASE AndAlso _
                              par.Code_region = CODE_REGION_BASE AndAlso par.Code_pays = CODE_PAYS_BASE _
                        Select par).SingleOrDefault
                End If
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        VERIFIE_CHANGEMENT_REGION = False
    End Sub

End Module
