''' <summary>
''' Collects an update report in a text file under REP_TEMP and later shows it to the user. The
''' constructor opens the writer and Log appends trimmed, non-empty text to it. ShowLog or CloseLog
''' then ends the session: ShowLog closes the writer, copies the file to a "_consultation" name and
''' opens that copy with the shell, while CloseLog closes without showing anything. Exceptions in
''' these steps go to EcritLog and are not raised to the caller.
''' </summary>
Public Class MajLogger
    Private _nomFichier As String
    Private _nomConsultation As String
    Private _fichierLog As System.IO.StreamWriter
    Public Sub New()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            ' The name depends only on the current day, with the slashes of the short date turned
            ' into underscores, so every run on the same day reuses the same file name.
            _nomFichier = REP_TEMP & "maj_" & Traduire("produits") & "_" & Replace(Date.Now.ToShortDateString, "/", "_") & ".txt"
            _nomConsultation = REP_TEMP & "maj_" & Traduire("produits") & "_" & Replace(Date.Now.ToShortDateString, "/", "_") & "_consultation" & ".txt"
            ' Append is False, so a file already written that day is overwritten; if opening
            ' fails, _fichierLog stays Nothing and Log then writes nothing.
            _fichierLog = New System.IO.StreamWriter(_nomFichier, False)
        Catch ex As Exception
            EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.ToString)

        End Try

    End Sub

    Public Sub Log(ByVal ligne As String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ligne = Trim(ligne)
            If ligne <> "" Then
                If Not IsNothing(_fichierLog) Then
                    ' Write adds no line break, so callers pass vbNewLine themselves to separate
                    ' entries.
                    _fichierLog.Write(ligne)
                End If
            End If
        Catch ex As Exception
            EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.ToString)

        End Try
    End Sub

    Public Sub ShowLog()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            _fichierLog.Close()
            Try
                ' If the copy fails, the error is logged and the closed log file itself is opened.
                System.IO.File.Copy(_nomFichier, _nomConsultation, True)
            Catch ex As Exception
                EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.ToString)
                System.Diagnostics.Process.Start(_nomFichier)
                Exit Sub
            End Try

            System.Diagnostics.Process.Start(_nomConsultation)
        Catch ex As Exception
            EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.ToString)

        End Try
    End Sub

    Public Sub CloseLog()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            If Not IsNothing(_fichierLog) Then
                _fichierLog.Close()

            End If
            ' Clearing the field makes later Log calls silently write nothing.
            _fichierLog = Nothing
        Catch ex As Exception
            EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.ToString)

        End Try
    End Sub

End Class
