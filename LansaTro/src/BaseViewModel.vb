' Reads and updates the single parameter row of the BASE table through the shared LINQ to SQL
' context `db`, and mirrors it in the shared `PARAM_BASE` field that most methods here refresh
' from `GetElement` before writing. At startup `ValiderBase` tries to load that row; only if that
' fails does it add missing columns with ALTER statements and create the row. It then calls
' `ValiderVersionBase`, which stamps the application version, checks the schema and forces data
' refreshes on a version change. The date-stamping methods call
' `GestionBase.OpenBaseSandifeed(False)` in their error paths. `VerifierBaseTest` and
' `ChangerBaseAbsente` can copy the database file, rewrite the INI entries or end the process.
Imports LansaTro.GestionApplication


Public Class BaseViewModel
 
    Public Shared ReadOnly Property GetElement As Base
        Get
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' `SingleOrDefault` returns Nothing for an empty table and throws when there is
                ' more than one row; the catch turns that into Nothing too, so callers cannot tell
                ' "no row" from "several rows".
                Dim retour As Base = (From t As Base In db.Base Select t).SingleOrDefault
                Return retour
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Get
    End Property
    
    Public Shared Function SetParamBase() As Boolean
       Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' `PARAM_BASE` is overwritten even when the read fails, so after a False return it
            ' holds Nothing.
            PARAM_BASE = GetElement
            If Not IsNothing(PARAM_BASE) Then
                Return True
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        
        Return False
    End Function
    
    Public Shared Sub AjouterParamBase()
    	Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Called when no single row could be read: a row already there is kept as PARAM_BASE,
            ' so a row is inserted only into an empty table.
            PARAM_BASE = db.Base.FirstOrDefault()
            If Not IsNothing(PARAM_BASE) Then Exit Sub
            PARAM_BASE = New Base
            ' `SetBaseInfo` fills the new entity before it is queued, so the inserted row is
            ' complete when `SubmitChanges` writes it.
            PARAM_BASE.SetBaseInfo()
            db.Base.InsertOnSubmit(PARAM_BASE)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Friend Shared Function RenvoieListeTables(ByVal codeTable As Integer) As List(Of TableDefinition)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Both list accessors only log and delegate to `TableDefinitionRepository`, adding no
        ' filtering of their own.
        Return TableDefinitionRepository.RenvoieListeTables(codeTable)
    End Function

    Friend Shared Function GetListeTables() As List(Of TableDefinition)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return TableDefinitionRepository.GetListeAllElements
    End Function

    Public Shared Sub MettreAJourDateMAJ(Optional ByVal dateMAJ As DateTime? = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' If no single row exists, `PARAM_BASE` is Nothing and the property access below throws
        ' inside the Try, so the catch handles it.
        PARAM_BASE = GetElement
        Try
            ' With no argument the current time is stored unconditionally. An explicit value can
            ' only move the date forward: if the stored value is later than or equal to the
            ' argument, the stored value is kept. For example, passing a time one hour before the
            ' stored one leaves the column unchanged.
            If IsNothing(dateMAJ) Then
                dateMAJ = DateTime.Now
            Else
                If Not IsNothing(PARAM_BASE.Date_maj_txt) AndAlso dateMAJ <= PARAM_BASE.Date_maj_txt Then dateMAJ = PARAM_BASE.Date_maj_txt
            End If
            PARAM_BASE.Date_maj_txt = dateMAJ
            db.SubmitChanges()
        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    
    Public Shared Sub MettreAJourDateMAJProd(Optional ByVal dateMAJ As DateTime? = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Same forward-only rule as `MettreAJourDateMAJ`, applied to the production column
        ' `Date_maj_prod_txt`.
        PARAM_BASE = GetElement
        Try
            If IsNothing(dateMAJ) Then
                dateMAJ = DateTime.Now
            Else
                If Not IsNothing(PARAM_BASE.Date_maj_prod_txt) AndAlso dateMAJ <= PARAM_BASE.Date_maj_prod_txt Then dateMAJ = PARAM_BASE.Date_maj_prod_txt
            End If
            PARAM_BASE.Date_maj_prod_txt = dateMAJ
            db.SubmitChanges()
        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Shared Sub MettreAJourDateMAJTech(Optional ByVal dateMAJ As DateTime? = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Same forward-only rule as `MettreAJourDateMAJ`, applied to `Date_maj_tech_txt`; failures
        ' are logged through `ErrorWithoutMessage` instead of `ErrorMessage`.
        PARAM_BASE = GetElement
        Try
            If IsNothing(dateMAJ) Then
                dateMAJ = DateTime.Now
            Else
                If Not IsNothing(PARAM_BASE.Date_maj_tech_txt) AndAlso dateMAJ <= PARAM_BASE.Date_maj_tech_txt Then dateMAJ = PARAM_BASE.Date_maj_tech_txt
            End If
            PARAM_BASE.Date_maj_tech_txt = dateMAJ
            db.SubmitChanges()
        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
        
   
    Public Shared Sub ReinitialiserAJourDateMAJ()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' `OpenBaseSandifeed` runs before the row is read, so the reset works on whatever `db`
        ' holds after that call.
        GestionBase.OpenBaseSandifeed(False)
        Dim elt As Base = GetElement
        Try
            ' A fixed early constant is written, so any later explicit value passed to
            ' `MettreAJourDateMAJ` is again accepted by its forward-only comparison.
            elt.Date_maj_txt = New DateTime(2010, 1, 1)
            db.SubmitChanges()

        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Shared Sub ReinitialiserAJourDateMAJTech()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        GestionBase.OpenBaseSandifeed(False)
        Dim elt As Base = GetElement
        Try
            ' Same reset as `ReinitialiserAJourDateMAJ` for the technical column, which
            ' `MettreAJourDateMAJTech` later compares against.
            elt.Date_maj_tech_txt = New DateTime(2010, 1, 1)
            db.SubmitChanges()

        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    
    Public Shared Sub MettreAJourDateSchema()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        GestionBase.OpenBaseSandifeed(False)
        PARAM_BASE = GetElement
        Try
            PARAM_BASE.Date_schema = DateTime.Now
            db.SubmitChanges()
        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    
    Public Shared Sub MettreAJourSauvegarde()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Both the shared `PARAM_BASE` and the row returned by `GetElement` are stamped, so
            ' the in-memory copy carries the new value whether or not they are the same object. If
            ' `PARAM_BASE` is Nothing the first assignment throws and nothing is submitted.
            PARAM_BASE.Date_derniere_sauvegarde = DateTime.Now
            GetElement.Date_derniere_sauvegarde = DateTime.Now
            db.SubmitChanges()
        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Shared Sub MettreAJourSauvegardeInet()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Same double stamping as `MettreAJourSauvegarde`, for the internet backup column.
            PARAM_BASE.Date_derniere_sauvegarde_internet = DateTime.Now
            GetElement.Date_derniere_sauvegarde_internet = DateTime.Now
            db.SubmitChanges()
        Catch ex As Exception
            GestionBase.OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    Public Shared Sub VerifierBaseTest()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        
        Try
            PARAM_BASE = GetElement
            If IsNothing(PARAM_BASE) Then Exit Sub
            ' In the test build, a base located in `REP_APPLI\Bases` (compared case-insensitively)
            ' is simply flagged `Version_test`. A base elsewhere that is already flagged is
            ' accepted with no action.
            If VERSION_TEST Then
                If UCase(REPERTOIRE_BASE) = UCase(REP_APPLI & "\Bases") Then 'si on est bien dans le répertoire test
                    If Not PARAM_BASE.Version_test Then
                        PARAM_BASE.Version_test = True
                        db.SubmitChanges()
                    End If
                    Exit Sub
                Else
                    If Not PARAM_BASE.Version_test Then 'si on est dans un autre répertoire 
                        'on propose une duplication dans le répertoire test 
                        If FunctionsApplication.MsgBox(TraitementChaines.Traduire("Cette base n'est pas une base de test, voulez-vous la dupliquer dans le dossier de test et travailler avec ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            'en l'acceptant la base est copiée dans le répertoire appli\bases, on la met en base de test et on la change en base courante 
                            'on vérifie que le nom n'existe pas dans le dépot      
                            Dim nouveauNomFichier As String = GetNewFileName(REP_APPLI & "\Bases", NOM_BASE)
                            ' The file is copied under a name that does not already exist in the
                            ' test folder. The globals and the three INI keys then point at the
                            ' copy before it is opened; `DISQUE_BASE` is rewritten with its
                            ' current value.
                            FileCopy(REPERTOIRE_BASE & "\" & NOM_BASE, REP_APPLI & "\Bases\" & nouveauNomFichier)
                            REPERTOIRE_BASE = REP_APPLI & "\Bases"
                            NOM_BASE = nouveauNomFichier
                            WritePrivateProfileString("BASE", "DISQUE_BASE", DISQUE_BASE, NOM_FICHIER_INI)
                            WritePrivateProfileString("BASE", "REPERTOIRE_BASE", REPERTOIRE_BASE, NOM_FICHIER_INI)
                            WritePrivateProfileString("BASE", "NOM_BASE", nouveauNomFichier, NOM_FICHIER_INI)
                            GestionBase.OpenBaseSandifeed(False)
                        Else
                            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas utiliser cette base dans la version de test"))
                            ' Declining the copy leads to `ChangerBaseAbsente`, which either
                            ' switches to another base or ends the application.
                            Call ChangerBaseAbsente()
                        End If
                    End If
                End If
            Else
                'si version de prod, on verifie que la base est bien en version prod 
                If PARAM_BASE.Version_test Then
                    ' In the production build a base flagged `Version_test` stops the process with
                    ' `End` once the message is acknowledged.
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Cette base est une base de test, vous ne pouvez pas l'ouvrir dans la version de production !"))
                    End
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Shared Function GetNewFileName(fileRep As String, fileName As String) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim nonTrouve As Boolean = False
        Dim increment As Integer = 0
        ' Name and extension are split once, and suffixes are inserted between them. For example,
        ' if `base.ext` and `base_1.ext` exist, the loop tries `base`, then `_1`, then `_2` and
        ' returns `base_2.ext`.
        Dim fileNameWithoutExtension As String = System.IO.Path.GetFileNameWithoutExtension(fileRep & "/" & fileName)
        Dim extension As String = System.IO.Path.GetExtension(fileRep & "/" & fileName)
        Dim nomCourant As String = fileName
        While Not nonTrouve
            Try
                If increment = 0 Then
                    nomCourant = fileNameWithoutExtension & extension
                Else
                    nomCourant = fileNameWithoutExtension & "_" & increment & extension
                End If
                ' `nonTrouve` becomes True when the candidate does not exist, which ends the loop.
                ' An exception while checking skips to the next suffix instead of returning.
                If System.IO.File.Exists(fileRep & "/" & nomCourant) Then
                    nonTrouve = False
                Else
                    nonTrouve = True
                End If
                increment += 1
            Catch ex As Exception
                nonTrouve = False
                increment += 1
            End Try
        End While
        Return nomCourant
    End Function


    Public Shared Sub ChangerBaseAbsente()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' `ChangerBase("")` must return True and the resulting path must exist; `Dir` returns
            ' an empty string for a missing file. Both failure branches end the process after the
            ' message.
            If GestionBase.ChangerBase("") Then
                EcritLog(REPERTOIRE_BASE & "\" & NOM_BASE)
                If Dir(REPERTOIRE_BASE & "\" & NOM_BASE) = "" Then
                    'on sort
                    FunctionsApplication.MsgBox(TraitementChaines.TradSansBase("Désolé, mais l'application ne peut continuer !"))
                    End
                End If
            Else
                'sortie
                FunctionsApplication.MsgBox(TraitementChaines.TradSansBase("Désolé, mais l'application ne peut continuer !"))
                End
            End If
                      
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Friend Shared Sub ValiderBase()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim config = ConfigApplication.Instance
        ''ajout de la colonne VERSION dans la table BASE
        If Not SetParamBase() Then
            
            If Not GestionBase.ExisteChampDansTable("BASE", "VERSION") Then
                myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN VERSION nvarchar(50)")
                config.ForcerSchema = True
            End If
            ''ajout de la colonne CODE_APPLICATION_JALVELIO
            If Not GestionBase.ExisteChampDansTable("BASE", "CODE_APPLICATION_JALVELIO") Then
                myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN CODE_APPLICATION_JALVELIO int null")
                config.ForcerSchema = True
            End If
            If Not GestionBase.ExisteChampDansTable("BASE", "Date_maj_prod_txt") Then
                myBaseConnector.LanceRequete("ALTER TABLE BASE ADD COLUMN Date_maj_prod_txt datetime null")
                config.ForcerSchema = True
            End If
            ' The row is read again after the columns are added, and a new row is inserted only if
            ' that second read also fails. Every structural change sets `ForcerSchema` for the
            ' later schema check.
            If Not SetParamBase() Then 'si retour à false -> pas de paramètre de base
                AjouterParamBase()
                config.ForcerSchema = True
            End If
        End If
        PATCH_32_ABANDONNE = False
        ' Version validation always runs, whether or not repairs were made above.
        ValiderVersionBase()
    End Sub

    Public Shared Sub ValiderVersionBase()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim config = ConfigApplication.Instance
        Try
            Dim versionAppli As String = RenvoieVersionApplication()
            Dim versionSchemaBase As String = ""
            Dim flagMaj As Boolean = False
            ' With no parameter row the stored version stays an empty string, so any non-empty
            ' application version forces the schema. A Nothing `Version` also compares equal to an
            ' empty string under VB string rules.
            If Not IsNothing(PARAM_BASE) Then
                versionSchemaBase = PARAM_BASE.Version
            End If

            If versionSchemaBase <> versionAppli Then 'si la version indiquée dans la base ≠ version de l'appli, on force le schema
                config.ForcerSchema = True
                flagMaj = True
            End If
            ''puis maj
            myBaseConnector.LanceRequete("UPDATE BASE set Version = '" & Replace(versionAppli, "'", "''") & "'")
            
            ' The schema check runs before the context is reopened, and both run before the forced
            ' refreshes, so those refreshes work against the updated schema.
            GestionBase.VerifierSchema(False)
            GestionBase.OpenBaseSandifeed(False)
            'si version update, on force la MAJ des tables techniques et mondiales
            If flagMaj Then
                ' On a version change both the world and technician data refreshes are forced in
                ' turn through the same `IVerifierMAJDonnees` variable.
                Dim verifMaj As IVerifierMAJDonnees = New VerifierMAJMondiaux
                verifMaj.ForcerMaj()
                verifMaj = New VerifierMAJTechnicien
                verifMaj.ForcerMaj()

            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

End Class
