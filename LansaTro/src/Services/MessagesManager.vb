Namespace Services
''' <summary>
''' Every member is Shared. GetMessage builds text from the Message enum, and TradSansBase maps
''' fixed French sentences to other languages by exact string comparison; the two methods do not
''' call each other.
''' </summary>
Public Class MessagesManager

    ''' <summary>
    ''' Returns French text for every message except applicationDuplication, which follows the UI
    ''' language. Messages with a parameter read parametres(0), so calling them without one throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function GetMessage(ByVal [message] As Message, ByVal ParamArray parametres() As String) As Object
        Dim key As String = [message]
        ' The language is computed on every call, but only the applicationDuplication branch reads
        ' it.
        Dim language As Langue = GetSystemLanguage()
        Select Case [message]
            Case Message.updateError
                Return "Échec de Mise à jour logicielle"
            Case Message.updateAvailable
                ' The parameter is joined as given, and extra parameters are ignored:
                ' GetMessage(Message.updateAvailable, "2.1") returns "Une mise à jour de 2.1 est
                ' disponible".
                Return "Une mise à jour de " & parametres(0) & " est disponible"
            Case Message.actualVersion
                Return "La version actuelle est " & parametres(0)
            Case Message.userVersion
                Return "Votre version est " & parametres(0)
            Case Message.installation
                Return "Installation en cours"
            Case Message.installationCompleted
                Return "Installation terminée"
            Case Message.runError
                Return "Désolé, mais l'application ne peut continuer !"
            Case Message.applicationDuplication
                ' language always holds one of the five values GetSystemLanguage returns, so the
                ' branch chosen depends only on the current thread's UI culture.
                Select Case language
                    Case Langue.francais
                        Return "Vous ne pouvez pas entrer dans le programme, il est probablement déjà lancé !"
                    Case Langue.espagnol
                        Return "No puede entrar dentro del programa "
                    Case Langue.italien
                        Return "Non potete utilizzare il programma "
                    Case Langue.anglais
                        Return "You can't start the program, it's probably already running "
                    Case Langue.turc
                        Return "Program açık olduğu için tekrar açamazsınız"
                    Case Else
                        Return "You can't start the program, it's probably already running "
                End Select
            Case Message.downloadProcessing
                Return "Téléchargement en cours"
            Case Message.downloadCompleted
                Return "Téléchargement terminé"
            Case Message.downloadPrepequistes
                Return "Téléchargement des prérequis"
            Case Message.errorSqlInstall
                Return "Impossible de continuer parce que SQL Server Compact n'est pas installé correctement"
            Case Message.errorSqlDownload
                Return "Impossible de télécharger des prérequis"
        End Select
        ' Unknown messages return the enum value itself, not a string.
        Return [message]
    End Function

    ''' <summary>
    ''' This reads the current thread's CurrentUICulture, so a culture set on that thread takes
    ''' precedence over the Windows display language.
    ''' </summary>
    Private Shared Function GetSystemLanguage() As Langue
        ' These are three-letter Windows language codes, so ENU and ENG both count as English.
        Dim info As String = System.Threading.Thread.CurrentThread.CurrentUICulture.ThreeLetterWindowsLanguageName
        ' UCase makes the match case-insensitive; a fr-FR culture gives "FRA" and returns
        ' francais.
        Select Case UCase(info)
            Case "FRA"
                Return Langue.francais
            Case "ENU", "ENG"
                Return Langue.anglais
            Case "ESP", "ESN"
                Return Langue.espagnol
            Case "ITA"
                Return Langue.italien
            Case "TUR", "TRK"
                Return Langue.turc
            Case Else
                ' Only the exact codes above match, and every other code falls back to English.
                Return Langue.anglais
        End Select
    End Function


    ''' <summary>
    ''' Translates a few fixed French texts by exact match. With French or an empty language the
    ''' text comes back unchanged, and so does any text not listed.
    ''' </summary>
    Public Shared Function TradSansBase(ByVal texte As String) As String
        ' langueCourante is set to FRANCAIS here, so the test below is false on every call and
        ' texte comes back through the final Else.
        Dim langueCourante As String = "FRANCAIS"

        ' If langueCourante held any other non-empty name, the translation cases would run; And
        ' evaluates both comparisons.
        If langueCourante <> "FRANCAIS" And langueCourante <> "" Then
            Select Case (texte)
                ' Matching is exact and case-sensitive. This literal ends with a doubled quote, so
                ' it matches only text that ends with an exclamation mark followed by a quote
                ' character.
                Case "Vous ne pouvez entrer dans le programme, il est probablement déjà lancé !"""
                    If langueCourante = "ESPAGNOL" Then
                        Return "No puede entrar dentro del programa "
                    ElseIf langueCourante = "ITALIEN" Then
                        Return "Non potete utilizzare il programma "
                    ElseIf langueCourante = "ANGLAIS" Then
                        Return "You can't start the program, it's probably already running "
                    ElseIf langueCourante = "TURC" Then
                        Return "Program açık olduğu için tekrar açamazsınız"
                    Else
                        ' Any other non-French language name, for example ALLEMAND, gets the
                        ' English text.
                        Return "You can't start the program, it's probably already running "
                    End If

                ' The trailing space is part of the key, so text without it reaches Case Else and
                ' comes back unchanged.
                Case "Vous ne pouvez entrer dans le programme "
                    If langueCourante = "ESPAGNOL" Then
                        Return "No puede entrar dentro del programa "
                    ElseIf langueCourante = "ITALIEN" Then
                        Return "Non potete utilizzare il programma "
                    ElseIf langueCourante = "ANGLAIS" Then
                        Return "You can't start the program "
                    Else
                        ' TURC has no branch in this case, so Turkish falls here and gets the
                        ' English text.
                        Return "You can't start the program "
                    End If

                ' This is exactly the runError text from GetMessage, so that message could be
                ' passed straight to TradSansBase.
                Case "Désolé, mais l'application ne peut continuer !"
                    If langueCourante = "ESPAGNOL" Then
                        Return "Lo siento, la applicacion no puede seguir !"
                    ElseIf langueCourante = "ITALIEN" Then
                        Return "Il programma non puo continuare !"
                    ElseIf langueCourante = "ANGLAIS" Then
                        Return "Sorry, but the program can't continue !"
                    Else
                        ' As in the previous case, TURC and any unlisted language get the English
                        ' sentence.
                        Return "Sorry, but the program can't continue !"
                    End If
                Case Else
                    Return texte
            End Select
        Else
            ' Both FRANCAIS and an empty language name reach this branch, and texte is returned
            ' unchanged.
            Return texte
        End If
    End Function

End Class
End Namespace
