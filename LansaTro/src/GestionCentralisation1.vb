' Builds and uploads a technician's centralisation package: each table the user's level allows is
' exported to a UTF-8 text file, the files are zipped, and the zip is written to the
' synchronisation server. VerifieCentralisation drives the whole run and takes its table list from
' RenvoieListeTablesACentraliser. With verif = 0 it only reports whether anything is pending.
' Otherwise it exports, zips and uploads. Only after the upload succeeds does it stamp the send
' date in PARAM and reset every STATUT to 0. If the upload fails, the statuses stay as they were,
' so the next run sends the same rows again.
Imports System.Runtime
Imports ICSharpCode
Imports System.Reflection
Imports Ionic.Zip
Imports System.Text
Imports System.IO

Imports System.Data.Linq
Imports System.Collections.Generic
Imports System.Security.Permissions


Module GestionCentralisation1

    ''' <summary>
    ''' fichierTout names a client file to delete remotely after a successful upload, verif = 0 only
    ''' checks whether there is anything to send, tout forces a full send, and onForce shows an
    ''' error box when the upload fails.
    ''' </summary>
    Public Function VerifieCentralisation(Optional ByVal fichierTout As String = "",
                                     Optional ByVal verif As Integer = 0,
                                     Optional ByVal tout As Boolean = False,
                                     Optional ByVal onForce As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Defaults to False; each branch below sets it, and it is the only value returned.
        Dim restult As Boolean
        ' Starts True so the pending-data checks run unless the PARAM row cannot be found or
        ' created.
        Dim retour As Boolean = True

        Dim repertoire As String
        Dim repTemp, myFile, fichierLog As String

        Dim ok_centralise As Boolean
        ' Both write targets are resolved up front, one for the upload and one for deleting the
        ' client file.
        Dim testUrlWrite = Connexion.ControleURLAccessibleEcriture(Declarations.URLEcriture.Synchronisation)
        Dim testUrlWriteClients = Connexion.ControleURLAccessibleEcriture(Declarations.URLEcriture.SolviviaNouveau)

        repertoire = Declarations.REP_APPLI
        repTemp = Declarations.REP_TEMP & "envoi_maj"

        ' The staging folder is reused between runs, so it is created only when missing.
        If Dir(repTemp, vbDirectory) = "" Then
            MkDir(repTemp)
        End If

        ' Dir is called again with the pattern after each Kill, which restarts the listing instead
        ' of walking one that is changing; the loop stops when no .TXT file is left.
        myFile = Dir(repTemp & "\" & "*.TXT")
        While myFile <> ""
            Kill(repTemp & "\" & myFile)
            myFile = Dir(repTemp & "\" & "*.TXT")
        End While

        ' The trailing backslash is stripped so the zip path below never holds a doubled
        ' separator.
        If Right(repertoire, 1) = "\" Then
            repertoire = Left(repertoire, Len(repertoire) - 1)
        End If

        myFile = repertoire & "\" & "centralisation_" & Declarations.CODE_TECHNICIEN_BASE & ".zip"

        ' The zip is saved to the same local path on every run, so any old one is deleted first.
        If Dir(myFile) <> "" Then
            File.Delete(myFile)
        End If

        'Si on doit envoyer toutes les données
        ' 1er test => si l'on n'a jamais centralisé => on doit centraliser toutes les données

        ' POUR LES CONSTANTES :

        ' On met les foreign keys sur les PARAMS au cas où il participerai à la centralisation
        Call GestionBase.SupprimerForeignKeys("", False)
        ' Foreign keys are dropped and rebuilt before export, so PARAMS carry them in case they
        ' take part in the centralisation.
        Call GestionBase.AjouterForeignKeys("")

        '     5/ Envoi de la centralisation sur Solvivia (upload d'un fichier zippé) :
        '        On crée un zip 'centralisation_001_002_003_yyyyMMddHHmmss.zip' un fichier non compressé avec
        '        toutes les données obligatoires + les données centralisées - mise à 0 du "Statut"

        Dim listTable = RenvoieListeTablesACentraliser()

        ' Unless a full send is already requested, the technician's PARAM row decides whether this
        ' run must become a full send.
        If Not tout Then
            Try

                ' SingleOrDefault throws if several rows match; the outer Catch logs it and leaves
                ' tout and retour unchanged.
                Dim parametre = (From cen In db.Param _
                         Where cen.Code_technicien = CODE_TECHNICIEN_BASE And cen.Code_region = CODE_REGION_BASE _
                        Select cen).SingleOrDefault

                ' When no row exists, an initialised one is inserted and queried again; an insert
                ' failure is only logged, and the second query then decides.
                If IsNothing(parametre) Then

                    Dim cen3 = New Param
                    cen3.Initialiser(False)
                    Try
                        db.Param.InsertOnSubmit(cen3)
                        db.SubmitChanges()
                    Catch ex As Exception
                        Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
                    End Try

                    parametre = (From cen In db.Param _
                        Where cen.Code_technicien = Declarations.CODE_TECHNICIEN_BASE And cen.Code_region = Declarations.CODE_REGION_BASE _
                        Select cen).SingleOrDefault
                End If

                If IsNothing(parametre) Then
                    retour = False
                End If

                ' A missing send date, or one on or before the fixed cutoff, switches to a full
                ' send.
                If Not IsNothing(parametre) AndAlso Not IsNothing(parametre.Date_envoi_centralisation) Then
                    If parametre.Date_envoi_centralisation.Value <= New Date(2015, 2, 15) Then
                        tout = True
                    End If
                Else
                    tout = True
                End If

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            End Try

        End If

        ok_centralise = False
        Dim req As String

        Dim etat = New EtatTable()

        ' When retour is False here, no PARAM row could be obtained and the function returns False
        ' without exporting.
        If retour Then

            retour = False

            ' A full send counts as pending whatever verif is, because every row is to be sent.
            If tout Then
                If verif > 0 Then
                    retour = True
                Else
                    retour = True
                End If
            Else

                ' LES DONNEES UTILISATEURS :
                ' On verifie qu'au moins une table a son champs statut <> 0
                ' Plus rapide à tester car cela ne parcourt pas toutes les tables
                For Each myTable As String In listTable
                    ' Only tables with a STATUT column can signal changes; the first table holding
                    ' a non-zero status ends the scan.
                    If GestionBase.ExisteChampDansTable(myTable, "STATUT") Then
                        req = "Select * from " & myTable & " where Statut is not Null and Statut <> 0 order by Statut desc"
                        If myBaseConnector.IsLigneExists(req) Then
                            If verif <> 0 Then
                                retour = True
                                Exit For
                            Else
                                retour = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            If Not retour Then
                restult = False
            Else
                ' With verif = 0 the caller only learns that data is waiting; nothing is written
                ' or sent.
                If verif = 0 Then
                    restult = True
                Else

                    For Each myTable As String In listTable
                        Const field As String = "STATUT"
                        Dim lignesAEnvoyer As Boolean

                        ' In a full send, tables without STATUT are exported too; in an
                        ' incremental send they are skipped.
                        If tout OrElse GestionBase.ExisteChampDansTable(myTable, field) Then
                            Try
                                ' Filters are appended one by one, and the presence of "where"
                                ' decides the joiner. Example: a table with CODE_REGION_USER,
                                ' CODE_USER and STATUT in incremental mode gives "Select * from T
                                ' where Code_region_user = R and Code_user = C and  Statut is not
                                ' Null and Statut <> 0".
                                req = "Select * from " & myTable

                                If GestionBase.ExisteChampDansTable(myTable, "CODE_REGION_USER") Then
                                    req = req & " where Code_region_user = " & CODE_REGION_BASE
                                End If

                                If GestionBase.ExisteChampDansTable(myTable, "CODE_USER") Then
                                    If req.Contains("where") Then
                                        req = req & " and "
                                    Else
                                        req = req & " where "
                                    End If
                                    req = req & "Code_user = " & CODE_TECHNICIEN_BASE
                                End If

                                If GestionBase.ExisteChampDansTable(myTable, "CODE_REGION") Then
                                    ' Region and country filters apply only when EtatTable
                                    ' classifies the table as regional or national, not merely
                                    ' because the column exists.
                                    If etat.EstUneTableRegional(myTable) Then
                                        If req.Contains("where") Then
                                            req = req & " and "
                                        Else
                                            req = req & " where "
                                        End If
                                        req = req & "Code_region = " & CODE_REGION_BASE
                                    End If
                                End If

                                If GestionBase.ExisteChampDansTable(myTable, "CODE_PAYS") Then
                                    If etat.EstUneTableNational(myTable) Then
                                        If req.Contains("where") Then
                                            req = req & " and "
                                        Else
                                            req = req & " where "
                                        End If
                                        req = req & "Code_pays = " & CODE_PAYS_BASE
                                    End If
                                End If

                                If Not tout Then
                                    If GestionBase.ExisteChampDansTable(myTable, field) Then
                                        If req.Contains("where") Then
                                            req = req & " and "
                                        Else
                                            req = req & " where "
                                        End If
                                        req = req & " Statut is not Null and Statut <> 0"
                                    End If
                                Else
                                    If GestionBase.ExisteChampDansTable(myTable, field) Then
                                        If req.Contains("where") Then
                                            req = req & " and "
                                        Else
                                            req = req & " where "
                                        End If
                                        ' A full send exports every row except those whose status
                                        ' is 3, and keeps rows with a null status.
                                        req = req & " (Statut is null or Statut <> 3)"
                                    End If
                                End If

                                ' The query is logged before the ORDER BY clause is added, so the
                                ' log shows only the filters.
                                Call GestionApplication.EcritLog(req)

                                If GestionBase.ExisteChampDansTable(myTable, "STATUT") Then
                                    req = req & " order by Statut desc"
                                End If

                                lignesAEnvoyer = myBaseConnector.IsLigneExists(req)

                            Catch ex As Exception
                                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
                                ' If building or running the filtered query throws, the table is
                                ' queried again with only the status filter, without the user,
                                ' region or country conditions.
                                req = "Select * from " & myTable
                                If Not tout Then
                                    req = req & " where Statut is not Null and Statut <> 0"
                                End If

                                If GestionBase.ExisteChampDansTable(myTable, "STATUT") Then
                                    req = req & " order by Statut desc"
                                End If

                                lignesAEnvoyer = myBaseConnector.IsLigneExists(req)
                            End Try

                            ' A table file is written only when the query returns rows; the same
                            ' query is passed to the writer, along with the incremental flag (Not
                            ' tout).
                            If lignesAEnvoyer Then
                                fichierLog = myTable
                                Call GenerationFichier.EcritEnteteTableDansFichier(fichierLog, repTemp & "\" & fichierLog & ".TXT", System.Text.Encoding.UTF8)
                                ' Ecrit les lignes à envoyer
                                Call GenerationFichier.EcritTableDansFichier(fichierLog, repTemp & "\" & fichierLog & ".TXT", System.Text.Encoding.UTF8, Not tout, True, False, req)

                                ' Set when any table produced a file, so an empty export ends with
                                ' False and no upload.
                                ok_centralise = True
                            End If
                        End If
                    Next

                    If Not ok_centralise Then
                        restult = False
                    Else
                        ' Compresse le fichier
                        Using zipFichier As New ZipFile
                            zipFichier.Comment = "Example Software - Jane Doe"

                            ' Only files from this run can be present, because the staging folder
                            ' was emptied at the start; each is added at the zip root.
                            For Each myTable As String In listTable
                                fichierLog = myTable
                                If Dir(repTemp & "\" & fichierLog & ".TXT") <> "" Then
                                    zipFichier.AddFile(repTemp & "\" & fichierLog & ".TXT", String.Empty)
                                End If
                            Next
                            zipFichier.Save(myFile)
                        End Using

                        ' Transfert sur le serveur
                        If tout Then
                            ' Remote name example: technician 12, country 1, region 3 at 14:05:09
                            ' gives /in/centralisation_<yyyyMMdd>140509_utf8_12_1_3_del.zip; the
                            ' _del suffix marks a full send.
                            fichierLog = "/in/centralisation_" & Format(Now(), "yyyyMMddHHmmss") & "_utf8_" & CODE_TECHNICIEN_BASE _
                                & "_" & CODE_PAYS_BASE & "_" & CODE_REGION_BASE & "_del.zip"
                        Else
                            fichierLog = "/in/centralisation_" & Format(Now(), "yyyyMMddHHmmss") & "_utf8_" & CODE_TECHNICIEN_BASE _
                                & "_" & CODE_PAYS_BASE & "_" & CODE_REGION_BASE & ".zip"
                        End If

                        ' Every later step (remote delete, date stamp, status reset) depends on
                        ' this upload succeeding.
                        If Connexion.EcritureFichier(myFile, fichierLog, testUrlWrite, False) Then

                            If fichierTout <> "" Then

                                ' The client folder is the technician name in lower case with
                                ' spaces and tildes removed, e.g. "Ab C~d" becomes "abcd".
                                Dim folder As String = LCase(Replace(Declarations.NOM_TECHNICIEN_BASE, " ", "")) ' Tous les fichiers envoyés par le technicien
                                folder = Replace(folder, "~", "")
                                Connexion.EffaceFichierFTP(testUrlWriteClients & "/clients/" & folder & "/", fichierTout)
                            End If

                            Try
                                Dim parametre As Param = (From cen In db.Param
                                Where cen.Code_technicien = CODE_TECHNICIEN_BASE And cen.Code_region = CODE_REGION_BASE
                                Select cen).SingleOrDefault

                                ' Throws if no single row matches; the Catch only logs it, and the
                                ' SQL update below still writes the date.
                                parametre.Date_envoi_centralisation = DateTime.Now
                                db.SubmitChanges()

                            Catch ex As Exception
                                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
                            End Try

                            ' The raw update stores only the day as yyyy/MM/dd, in the database
                            ' opened by OpenBaseCaltalin, and runs after the LINQ update with its
                            ' full timestamp.
                            req = "Update PARAM set DATE_ENVOI_CENTRALISATION = '" & Format(Date.Now, "yyyy/MM/dd")
                            req = req & "' where Code_technicien = " & Declarations.CODE_TECHNICIEN_BASE & " and Code_region = " & Declarations.CODE_REGION_BASE

                            GestionBase.OpenBaseCaltalin(False)
                            myBaseConnector.LanceRequete(req)

                            GestionCentralisation.NettoyerProduitsCentralisation()

                            ' On remet à 0 les statuts
                            For Each myTable As String In listTable
                                If GestionBase.ExisteChampDansTable(myTable, "STATUT") Then
                                    req = "Update " & myTable & " set Statut = 0"
                                    myBaseConnector.LanceRequete(req)
                                End If
                            Next

                            restult = True
                        Else

                            ' When the upload fails, statuses are left as they were, so the same
                            ' rows are picked up again on the next run.
                            If onForce Then
                                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Impossible d'envoyer la centralisation, réessayez plus tard !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                            End If
                            restult = False
                        End If
                    End If
                End If

            End If
        Else
            restult = False
        End If

        Return restult
    End Function

    ''' <summary>
    ''' Renvoie la liste des tables à centraliser. Rempli si besoin les PARAM_PDA, PARAM_PAYS ou PARAM_REGION
    ''' selon le niveau d'utilisation par le technicien
    ''' </summary>
    Public Function RenvoieListeTablesACentraliser() As List(Of String)

        ' Tables are gathered into four level buckets, then joined in a fixed order: admin,
        ' country, region, PDA.
        Dim liste As New List(Of String)
        Dim listeADMIN As New List(Of String)
        Dim listeUSER_PAYS As New List(Of String)
        Dim listeUSER_REGION As New List(Of String)
        Dim listeUSER_PDA As New List(Of String)
        Dim requete As String

        ' Without TABLE_DEFINITION no bucket is filled and the returned list is empty.
        If GestionBase.ExisteTable("TABLE_DEFINITION") Then
            ' Ordering by Type_table, then Ordre, keeps each bucket in its defined Ordre sequence.
            requete = "Select * from TABLE_DEFINITION order by Type_table,Ordre "

            Dim lignes As IList = myBaseConnector.GetAllLignes(requete)
            For Each ligne In lignes
                Dim nom As String = ligne("Nom")
                ' Types 1 to 4 and 6 to 8 are mapped to the buckets; any other type is ignored.
                Select Case ligne("Type_table")
                    Case 1, 6 ' Constantes ADMIN
                        listeADMIN.Add(nom)
                    Case 2, 7 ' Constantes utilisateur pays
                        listeUSER_PAYS.Add(nom)
                    Case 3, 8 ' Constantes utilisateur région
                        listeUSER_REGION.Add(nom)
                    Case 4 ' Données utilisateur PDA
                        listeUSER_PDA.Add(nom)
                End Select
            Next
        End If

        ' ON ajoute les tables à centraliser suivant les niveaux utilisateurs
        If TechnicienModel.RenvoieCodeTechnicienAdministrateur() = CODE_TECHNICIEN_BASE Then
            liste.AddRange(listeADMIN)
        End If
        If EST_RESPONSABLE_NATION Then
            liste.AddRange(listeUSER_PAYS)
        End If
        If EST_RESPONSABLE_REGION Then
            liste.AddRange(listeUSER_REGION)
        End If
        ' PDA user data is always included, whatever the technician's level.
        liste.AddRange(listeUSER_PDA)

        Return liste
    End Function

End Module
