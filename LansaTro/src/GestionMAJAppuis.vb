' Checks for and installs updates of the "appuis" files for the current language.
' VerifierMAJAppuis decides whether an update should be fetched: it sets the shared
' AppuisARecuperer flag and returns the date to record, or returns an empty string when nothing is
' to be done. RecupererMAJAppuis then takes that date, gets the zip archive from the desktop or
' the web, extracts it into the language folder and saves the date in DATE_MAJ_APPUIS and the INI
' file. Both use RenvoieNomArchive and RenvoieNomFichierMaj, so the archive and date-file names
' always match the Icownic setting.
Imports LansaTro.TraitementChaines
Imports System.IO

Public Class GestionMAJAppuis
    ''' <summary>
    ''' The Icownic setting picks which zip is downloaded and looked for on the desktop.
    ''' </summary>
    Public Shared Function RenvoieNomArchive() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomArchive As String
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            nomArchive = "appuis_icownic.zip"
        Else
            nomArchive = "appuis.zip"
        End If
        Return nomArchive
    End Function

    Public Shared Function RenvoieNomFichierMaj() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nom As String
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            nom = "DATE_MAJ_APPUIS_ICOWNIC.TXT"
        Else
            nom = "DATE_MAJ_APPUIS.TXT"
        End If
        Return nom
    End Function


    ''' <summary>
    ''' The result is non-empty only on the paths that also set AppuisARecuperer to True. Every
    ''' other outcome, including a caught exception, falls through to the empty string at the end.
    ''' </summary>
    Public Shared Function VerifierMAJAppuis(Optional forcerRecuperation As Boolean = False) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim dateLue As String
        Dim lectureReussie As Boolean = False
        Dim forcer As Boolean
        Dim nomFichier As String
        Try
            nomFichier = RenvoieNomArchive()
            Dim nomFichierDate = RenvoieNomFichierMaj()
            ' A missing appuis folder, a missing language subfolder or an empty language folder
            ' sets forcer. This later skips the date comparison and goes straight to offering the
            ' download.
            If Not Directory.Exists(REP_TRADUCTION & "\" & "appuis") Then
                EcritLog(REP_TRADUCTION & "\" & "appuis = " & "'' ")
                MkDir(REP_TRADUCTION & "\" & "appuis")
                forcer = True
                EcritLog("On force")
            End If
            If Not Directory.Exists(REP_TRADUCTION & "\" & "appuis\" & LANGUE_TXT) Then
                EcritLog(REP_TRADUCTION & "\" & "appuis\" & LANGUE_TXT & " = " & "'' ")
                MkDir(REP_TRADUCTION & "\" & "appuis\" & LANGUE_TXT)
                forcer = True
                EcritLog("On force")
            End If
            If Directory.GetFiles(REP_TRADUCTION & "\" & "appuis\" & LANGUE_TXT).Count = 0 Then
                EcritLog(REP_TRADUCTION & "\" & "appuis" & LANGUE_TXT & ".Count = 0 ")
                forcer = True
                EcritLog("On force")
            End If
            ' An archive already on the desktop takes priority, whether forced or not. It is
            ' marked for installation and its creation time, converted to text, is returned as the
            ' update date without contacting the web.
            If Dir(REP_BUREAU & "\" & nomFichier, FileAttribute.Normal) <> "" Then
                AppuisARecuperer = True
                Return File.GetCreationTime(REP_BUREAU & "\" & nomFichier)
            Else
                'connexion à internet : si l'archive ne se trouve pas sur le bureau on la télécharge depuis internet
                If CONNEXION_ADSL_OUVERTE Then
                    EcritLog("CONNEXION_ADSL_OUVERTE")
                    ' Without an open connection nothing is fetched and an empty string is
                    ' returned. On the normal path the date file is downloaded and its date
                    ' compared with the stored one; the forced path below downloads it without
                    ' checking the result and asks a different question, or none at all.
                    If forcer = False And forcerRecuperation = False Then
                        'vérifier si il y a une mise à jour sur le web
                        lectureReussie = LectureFichier("appuis/" & LANGUE_TXT, nomFichierDate, REP_TEMP, True)
                        If lectureReussie Then
                            EcritLog("Lecture OK " & lectureReussie)
                            'lecture du fichier texte contenant la date de MAJ
                            If Dir(REP_TEMP & nomFichierDate, FileAttribute.Normal) <> "" Then
                                ' Only the first line of the date file is read. A value that
                                ' IsDate rejects ends the check with no update.
                                Using sr As StreamReader = New StreamReader(REP_TEMP & nomFichierDate)
                                    dateLue = sr.ReadLine()
                                End Using
                                If IsDate(dateLue) Then
                                    EcritLog(dateLue)
                                    EcritLog(DATE_MAJ_APPUIS)
                                    'comparer les dates, proposer de télécharger si la date sur le web est plus précise que la date dans le fichier ini
                                    If dateLue > DateAdd("s", 1, DATE_MAJ_APPUIS) Then
                                        ' The user is prompted only when the web date is later
                                        ' than DATE_MAJ_APPUIS plus one second, so an equal date
                                        ' does not prompt. Answering No leads to an empty result.
                                        If FunctionsApplication.MsgBox(Traduire("Une mise à jour des appuis techniques est disponible sur le Web, voulez-vous la télécharger (<oui> recommandé)", False, False, ""), MsgBoxStyle.YesNo, Nothing) = vbYes Then
                                            AppuisARecuperer = True
                                            EcritLog("Appuis a recuperer" & AppuisARecuperer)
                                            Return dateLue
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' The download result is ignored here; if no date file is present
                        ' afterwards, nothing is offered.
                        LectureFichier("appuis/" & LANGUE_TXT, nomFichierDate, REP_TEMP, True)
                        'lecture du fichier texte contenant la date de MAJ
                        If Dir(REP_TEMP & nomFichierDate, FileAttribute.Normal) <> "" Then
                            Using sr As StreamReader = New StreamReader(REP_TEMP & nomFichierDate)
                                dateLue = sr.ReadLine()
                            End Using
                            If IsDate(dateLue) Then
                                ' With forcerRecuperation the user is not asked, and the date is
                                ' returned directly.
                                If forcerRecuperation Then
                                    AppuisARecuperer = True
                                    Return dateLue
                                Else
                                    If FunctionsApplication.MsgBox(Traduire("Vos appuis techniques ne sont pas à jour. ", False, False, "") &
                                              Traduire("Voulez-vous les récupérer sur Internet ? ", False, False, "") &
                                              Traduire("(attention, cette opération dure plusieurs minutes)", False, False, ""), MsgBoxStyle.YesNo, Nothing) = vbYes Then
                                        AppuisARecuperer = True
                                        EcritLog("Appuis a recuperer" & AppuisARecuperer)
                                        Return dateLue
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EcritLog("Erreur appuis")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' dateLue is the value returned by VerifierMAJAppuis; when it is empty, today's date is
    ''' recorded instead.
    ''' </summary>
    Public Shared Sub RecupererMAJAppuis(dateLue As String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomFichier = RenvoieNomArchive()
        Dim nomFichierDate = RenvoieNomFichierMaj()
        'télécharger le fichier zip depuis le serveur WEB
        If Dir(REP_BUREAU & "\" & nomFichier, FileAttribute.Normal) = "" Then
            ' The archive is downloaded to the desktop only when it is not already there, so an
            ' archive placed there by hand is used as is.
            LectureFichier("appuis/" & LANGUE_TXT, nomFichier, REP_BUREAU, True)
        End If
        'dezipper l'archive sur le poste du clien
        If (Dir(REP_BUREAU & "\" & nomFichier, FileAttribute.Normal) <> "") Then
            ' The language folder is deleted and recreated before the archive is copied in, so
            ' files missing from the new archive do not survive. This happens only when an archive
            ' is actually on the desktop, which is then removed.
            Directory.Delete(REP_TRADUCTION & "\appuis\" & LANGUE_TXT, True)
            Directory.CreateDirectory(REP_TRADUCTION & "\appuis\" & LANGUE_TXT)
            FileCopy(REP_BUREAU & "\" & nomFichier, REP_TRADUCTION & "\appuis\" & LANGUE_TXT & "\" & nomFichier)
            Kill(REP_BUREAU & "\" & nomFichier)
        End If

        ' If no archive reached the language folder, the user is told nothing.
        If File.Exists(REP_TRADUCTION & "\appuis\" & LANGUE_TXT & "\" & nomFichier) Then
            ' A result of 0 from ExtractArchive is treated as success. The archive is deleted
            ' whatever the result.
            Dim resultatUnzip = ExtractArchive(REP_TRADUCTION & "\appuis\" & LANGUE_TXT & "\" & nomFichier, REP_TRADUCTION & "\appuis\" & LANGUE_TXT, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
            File.Delete(REP_TRADUCTION & "\appuis\" & LANGUE_TXT & "\" & nomFichier)
            If resultatUnzip = 0 Then
                If dateLue = "" Then
                    dateLue = Date.Today.ToString
                End If
                ' The date is kept in the shared DATE_MAJ_APPUIS, which the next VerifierMAJAppuis
                ' comparison reads, and in section APPUIS of NOM_FICHIER_INI under the language
                ' key.
                DATE_MAJ_APPUIS = dateLue
                WritePrivateProfileString("APPUIS", LANGUE_TXT, CStr(DATE_MAJ_APPUIS), NOM_FICHIER_INI)
                FunctionsApplication.MsgBox(Traduire("Appuis techniques récupérés !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Else
                FunctionsApplication.MsgBox(Traduire("Les appuis techniques n'ont pas été récupérés !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
        End If

    End Sub
End Class
