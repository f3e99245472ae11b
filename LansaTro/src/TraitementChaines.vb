' Text helpers for the user interface: accent stripping, capitalising, e-mail and file-name
' checks, detecting the system language and translating interface strings. Traduire does most of
' the work: it removes accents and surrounding punctuation from a French text and looks the core
' up in the traduction table through myTraductionConnector. It then re-wraps the answer and sets
' its case to match the input. It reads shared state set elsewhere (LANGUE_TXT, LANGUE_ABBR,
' TRADUCTION_OUVERTE, ADMINISTRATEUR, DEVELOPPEUR), and it looks nothing up unless
' TRADUCTION_OUVERTE is set. TradSansBase answers a fixed set of messages without any database and
' passes every other text to Traduire, and EstMemeNom builds on SansAccents.
Imports System.Globalization
Module TraitementChaines



    ''' <summary>
    ''' Upper-cases the first character and lower-cases all the others, so "jEAN" gives "Jean". An
    ''' empty string, or Nothing (Len gives 0), is returned as it came in.
    ''' </summary>
    Function AjustCase(ByVal text As String) As String
        Dim élément1, élément2 As String
        If Len(text) = 0 Then Return text
        élément1 = UCase(Microsoft.VisualBasic.Left(text, 1))
        élément2 = LCase(Right(text, text.Length - 1))
        Return élément1 & élément2

    End Function

    ''' <summary>
    ''' Returns a copy of the text with the listed French and Turkish accented letters replaced by
    ''' their plain letter, keeping case, so "Ça été" gives "Ca ete". Letters not listed, such as
    ''' "ñ" or "œ", pass through unchanged, and Nothing gives "" because Len is then 0.
    ''' </summary>
    Public Function SansAccents(ByVal chaine As String) As String
        '================================================
        'on transforme un texte avec accents en texte sans accents
        '================================================

        Dim Curseur As Integer
        Dim resultat As String
        Dim caractere As String
        resultat = ""
        ' Works one character at a time with the 1-based Mid, so each input character gives
        ' exactly one output character and the length never changes.
        For Curseur = 1 To Len(chaine)
            caractere = Mid(chaine, Curseur, 1)
            ' The lower-case forms are tested before the upper-case ones, and a character that
            ' matches no Case is appended as it is.
            Select Case caractere
                Case "î", "ï", "ı"
                    caractere = "i"
                Case UCase("î"), UCase("ï"), UCase("ı")
                    caractere = "I"
                Case "é", "ê", "ë", "è"
                    caractere = "e"
                Case UCase("é"), UCase("ê"), UCase("ë"), UCase("è")
                    caractere = "E"
                Case "ö", "ô"
                    caractere = "o"
                Case UCase("ö"), UCase("ô")
                    caractere = "O"
                Case "ù", "û", "ü"
                    caractere = "u"
                Case UCase("ù"), UCase("û"), UCase("ü")
                    caractere = "U"
                Case "â", "ä", "à"
                    caractere = "a"
                Case UCase("â"), UCase("ä"), UCase("à")
                    caractere = "A"
                Case "ç"
                    caractere = "c"
                Case UCase("ç")
                    caractere = "C"
                Case "ğ"
                    caractere = "g"
                Case UCase("ğ")
                    caractere = "G"
                Case "ş"
                    caractere = "s"
                Case UCase("ş")
                    caractere = "S"
            End Select
            resultat &= caractere
        Next

        Return resultat
    End Function

    ''' <summary>
    ''' Translates a French interface text into quelleLangue, or into the current language when
    ''' quelleLangue is empty. With versFrançais set, it goes the other way, from that language back
    ''' to French. onForce makes the lookup run even when the target is French. On any failure, or
    ''' when no usable translation is found, the original text is returned.
    ''' </summary>
    Public Function Traduire(ByVal texteInitial As String, Optional ByVal onForce As Boolean = False, Optional ByVal versFrançais As Boolean = False, Optional ByVal quelleLangue As String = "") As String
        'on suppose que le texte initial est en français

        Dim SQL, Resultat, TexteRéduit As String
        Dim ok As Boolean
        Dim Curseur As Integer
        Dim SigleLangue As String

        Dim texteallemandIN As String
        ' The working copy is changed below (accents and wrapping removed), while texteInitial is
        ' kept for the fallbacks and for matching the case.
        texteallemandIN = texteInitial

        ' Administrators and developers always force the lookup, so French texts they see still go
        ' through the table and can be added to it.
        If ADMINISTRATEUR Or DEVELOPPEUR Then
            onForce = True
        End If

        Resultat = ""

        If quelleLangue = "" Then
            quelleLangue = LANGUE_TXT
            SigleLangue = LANGUE_ABBR
        Else
            ' The language name is turned into a code and then into the short symbol that becomes
            ' the suffix of the column name, as in Texte_ plus that symbol.
            SigleLangue = RenvoieSymboleLangue(Val(RenvoieCode(quelleLangue, "LANGUE", "", "", False, True)))
        End If

        If texteallemandIN = "" Then
            Return texteInitial
        End If

        ' Without an open translation store, or for French output that is not forced, the text
        ' comes back untouched, with no stripping and no change of case.
        If Not TRADUCTION_OUVERTE Then
            'pas de fichier traduction. on imprime ce que l'on nous donne
            Return texteInitial

        Else
            If quelleLangue = "FRANCAIS" And Not onForce Then
                'si l'on veut traduire en français, et que le texte d'origine est en français, alors on le rend tel quel
                Return texteInitial
            End If

        End If

        Dim ponctuationGauche, ponctuationDroite As String
        ponctuationGauche = ""
        ponctuationDroite = ""
        ' Lookups use the accent-free form, so the Texte_fr values in the table are compared
        ' against text run through SansAccents.
        Dim TexteEnCours As String = SansAccents(texteallemandIN)
        Curseur = 1
        ' Peels leading spaces, commas, full stops and ampersands into ponctuationGauche. The
        ' Curseur bound ends the loop when the whole text is punctuation.
        While InStr(" ,.&", Mid(TexteEnCours, Curseur, 1)) <> 0 And Curseur <= Len(TexteEnCours)
            ponctuationGauche = ponctuationGauche & Mid(TexteEnCours, Curseur, 1)
            Curseur = Curseur + 1
        End While
        ' Example: ", Bonjour !" leaves ", " on the left and "Bonjour !" here. The loop below then
        ' moves " !" to the right, leaving "Bonjour" as the key.
        TexteEnCours = Mid(TexteEnCours, Curseur)
        If TexteEnCours <> "" Then
            Curseur = Len(TexteEnCours)
            ok = True
            ' Walks back from the end while the character is one of space ? ! , . :, building
            ' ponctuationDroite in its original order by prepending. The right-hand set differs
            ' from the left-hand one, so a leading "?" is kept in the text.
            While Curseur > 0 And ok
                If InStr(" ?!,.:", Mid(TexteEnCours, Curseur, 1)) = 0 Then
                    ok = False
                Else
                    ponctuationDroite = Mid(TexteEnCours, Curseur, 1) & ponctuationDroite
                    Curseur = Curseur - 1
                End If
            End While
            TexteEnCours = Left(TexteEnCours, Curseur)

        End If
        ' Only one pair each of quotes, then angle brackets, then parentheses is removed, in that
        ' order. Each pair is added to the inside of the punctuation already collected, so the
        ' parts rebuild in the right order at the end.
        If Len(TexteEnCours) > 1 And Left(TexteEnCours, 1) = """" And Right(TexteEnCours, 1) = """" Then
            ponctuationGauche = ponctuationGauche & """"
            ponctuationDroite = """" & ponctuationDroite
            TexteEnCours = Mid(TexteEnCours, 2, Len(TexteEnCours) - 2)
        End If
        If Left(TexteEnCours, 1) = "<" And Right(TexteEnCours, 1) = ">" Then
            ponctuationGauche = ponctuationGauche & "<"
            ponctuationDroite = ">" & ponctuationDroite
            TexteEnCours = Mid(TexteEnCours, 2, Len(TexteEnCours) - 2)

        End If
        If Left(TexteEnCours, 1) = "(" And Right(TexteEnCours, 1) = ")" Then
            ponctuationGauche = ponctuationGauche & "("
            ponctuationDroite = ")" & ponctuationDroite
            TexteEnCours = Mid(TexteEnCours, 2, Len(TexteEnCours) - 2)
        End If


        ' From here both variables hold the stripped key, so the lookup and the insert below never
        ' see the wrapping punctuation.
        texteallemandIN = TexteEnCours


        Try
            ' In the reverse direction the key is searched in the column for the source language,
            ' and the French column is returned. When several rows match, the loop keeps the last
            ' one.
            If versFrançais Then
                Dim myTraductionRows As IList
                'on reconnait le texte et on traduit
                SQL = "Select Texte_fr from traduction where Texte_" & SigleLangue & " = '" & Replace(TexteEnCours, "'", "''") & "'"
                myTraductionRows = myTraductionConnector.GetAllLignes(SQL)

                For Each datarow As Object In myTraductionRows
                    Resultat = datarow.Item(0)
                Next

            Else

                ' An empty value at the end of the loop means no row matched, or the French column
                ' was null.
                Dim myConst_text_fr As String = ""
                'on traduit depuis le français vers une autre langue
                'récupère le mot à traduire
                SQL = "Select Texte_fr, Texte_" & SigleLangue & " from traduction where Texte_fr = '" & Replace(texteallemandIN, "'", "''") & "'"
                Dim myTraductionRows As IList

                myTraductionRows = myTraductionConnector.GetAllLignes(SQL)


                For Each datarow As Object In myTraductionRows

                    ' Null columns are skipped, so a French row with no translation yet leaves
                    ' Resultat empty.
                    If Not datarow.IsDBNull(0) Then myConst_text_fr = datarow.Item(0)

                    If Not datarow.IsDBNull(1) Then Resultat = datarow.Item(1)

                Next
                ' Unknown French text: keys containing "XX", and numbers, are returned as given.
                ' Anything else is added to the table as a new French entry, but only while the
                ' program itself runs in French, so translators can fill it in later.
                If myConst_text_fr = "" And texteallemandIN <> "" Then
                    If texteallemandIN.ToUpper.Contains("XX") OrElse IsNumeric(texteallemandIN) Then
                        Resultat = texteInitial
                    Else


                        If LANGUE_TXT = "FRANCAIS" Then
                            SQL = "Insert into traduction (Texte_fr) values ('" & Replace(texteallemandIN, "'", "''") & "')"
                            myTraductionConnector.LanceRequete(SQL)
                        End If

                        Resultat = texteInitial
                    End If
                ElseIf quelleLangue = "FRANCAIS" Then
                    Resultat = texteInitial
                ElseIf Resultat = "" Then
                    Resultat = texteallemandIN
                End If



            End If
            ' French results are returned without re-adding punctuation or changing case. In the
            ' forward direction Resultat is then texteInitial, which already has them.
            If quelleLangue = "FRANCAIS" Then
            Else
                Resultat = ponctuationGauche & Resultat & ponctuationDroite




                ' Copies the case pattern of the original onto the translation. All lower case
                ' gives a lower-case result, all upper case gives an upper-case result, and a
                ' capital followed by lower case gives the same shape. Any other mix leaves the
                ' table's case as it is. A text with no letters, such as "12", counts as lower
                ' case.
                If LCase(texteInitial) = texteInitial Then
                    Resultat = LCase(Resultat)
                ElseIf UCase(texteInitial) = texteInitial Then
                    Resultat = UCase(Resultat)
                Else
                    ' Builds the capitalised form of the original (first character upper, the rest
                    ' lower) to test whether the input has exactly that shape.
                    TexteRéduit = LCase(texteInitial)
                    If Len(TexteRéduit) > 0 Then Mid(TexteRéduit, 1, 1) = UCase(Microsoft.VisualBasic.Left(TexteRéduit, 1))
                    If TexteRéduit = texteInitial Then
                        Resultat = LCase(Resultat)
                        If Len(Resultat) > 0 Then Mid(Resultat, 1, 1) = UCase(Microsoft.VisualBasic.Left(Resultat, 1))
                    End If
                End If

            End If
        Catch ex As Exception

            ' Any exception during the lookup or insert gives back the untranslated text, without
            ' changing its case.
            Resultat = texteInitial
        End Try

        ' A result of only spaces, such as a blank cell in the table, also falls back to the
        ' original text.
        If Trim(Resultat) = "" Then
            Resultat = texteInitial
        End If


        Return Resultat
    End Function

    Function VerifieAdresseCourriel(ByVal adresse As String) As Boolean
        adresse = Trim(adresse)
        If InStr(adresse, "@") > 0 Then
            ' Cutting at the "@" makes the following dot search look only at the domain part.
            adresse = Mid(adresse, InStr(adresse, "@"))
            If InStr(adresse, ".") > 0 Then
                adresse = Mid(adresse, InStr(adresse, "."))
                If Len(adresse) > 1 Then
                    Return (True)
                Else
                    Return (False)
                End If
            Else
                Return (False)
            End If
        Else
            Return (False)

        End If
    End Function

    ''' <summary>
    ''' Maps the installed Windows UI culture to one of the program's language names by its
    ''' two-letter prefix, so "en-US" gives ANGLAIS. Any other culture, or an exception while
    ''' reading it, gives FRANCAIS.
    ''' </summary>
    Function RenvoieLangueSysteme() As String
        Try
            Dim culture As System.Globalization.CultureInfo

            culture = CultureInfo.InstalledUICulture

            If culture.Name.StartsWith("en") Then
                Return ("ANGLAIS")
            ElseIf culture.Name.StartsWith("fr") Then
                Return ("FRANCAIS")
            ElseIf culture.Name.StartsWith("es") Then
                Return ("ESPAGNOL")
            ElseIf culture.Name.StartsWith("it") Then
                Return ("ITALIEN")
            ElseIf culture.Name.StartsWith("tr") Then
                Return ("TURC")
            End If
        Catch ex As Exception
        End Try

        Return ("FRANCAIS")
    End Function

    ''' <summary>
    ''' Translates the fixed messages needed before the translation database can be used, such as
    ''' start-up and database errors. It uses the current language, or the system language when
    ''' LANGUE_TXT is not yet set. French returns the text unchanged. In each inner Select, an
    ''' unlisted language gets the English wording, so TURC gets Turkish only for the first message.
    ''' </summary>
    Function TradSansBase(ByVal texte As String) As String
        '   version particulière qui remplace Traduire, mais qui n'utilise aucune base de données
        'on traduit à la main (erreur inside)


        Dim ancienneLangue As String = LANGUE_TXT
        ' LANGUE_TXT may still be empty this early, before the settings are loaded, hence the
        ' fallback to the operating system language.
        If LANGUE_TXT = "" Then ancienneLangue = RenvoieLangueSysteme()
        If ancienneLangue = "FRANCAIS" Or ancienneLangue = "" Then
            Return texte
        Else
            ' The Case values must match the calling French text exactly, including trailing
            ' spaces. Otherwise the text falls through to Traduire.
            Select Case texte
                Case "Vous ne pouvez entrer dans le programme, il est probablement déjà lancé !"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("No puede entrar dentro del programa ")
                        Case "ITALIEN"
                            Return ("Non potete utilizzare il programma ")
                        Case "ANGLAIS"
                            Return ("You can't start the program, it's probably already running ")
                        Case "TURC"
                            Return ("Muhtemelen program acik, bu yuzden programi calistiramazsin")

                        Case Else
                            Return ("You can't start the program, it's probably already running ")
                    End Select

                Case "Vous ne pouvez entrer dans le programme "
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("No puede entrar dentro del programa ")
                        Case "ITALIEN"
                            Return ("Non potete utilizzare il programma ")
                        Case "ANGLAIS"
                            Return ("You can't start the program ")


                        Case Else
                            Return ("You can't start the program ")
                    End Select
                Case "Voulez-vous lancer la réparation et le compactage de la base ?"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Quiere lanzar la reparacion y el compactage de la database ?")
                        Case "ITALIEN"
                            Return ("Volete effetuare la riparazione e la compressione des database ?")
                        Case "ANGLAIS"
                            Return ("Do you want to repair and compress the database ?")
                        Case Else


                            Return ("Do you want to repair and compress the database ?")
                    End Select

                Case "Désolé, mais l'application ne peut continuer !"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Lo siento, la applicacion no puede seguir !")
                        Case "ITALIEN"
                            Return ("Il programma non puo continuare !")
                        Case "ANGLAIS"
                            Return ("Sorry, but the program can't continue !")
                        Case Else


                            Return ("Sorry, but the program can't continue !")
                    End Select
                Case "La base"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("La database")
                        Case "ITALIEN"
                            Return ("Il database")
                        Case "ANGLAIS"
                            Return ("The database")


                        Case Else
                            Return ("The database")
                    End Select

                Case "n'existe pas, il va falloir indiquer où se trouve cette base !"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("no existe, seria necesario indicar donde la database esta")
                        Case "ITALIEN"
                            Return ("non esiste, é necessario indicare la posizione del database")
                        Case "ANGLAIS"
                            Return ("doesn't exist, you need to show where the database is located")


                        Case Else
                            Return ("doesn't exist, you need to show where the database is located")
                    End Select
                Case "n'existe pas !"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("no existe !")
                        Case "ITALIEN"
                            Return ("non esiste !")
                        Case "ANGLAIS"
                            Return ("doesn't exist !")


                        Case Else
                            Return ("doesn't exist !")
                    End Select

                Case "Vous devez d'abord changer votre séparateur décimal en point"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Primero, tiene que cambiar su separador decimal en punto")
                        Case "ITALIEN"
                            Return ("Dovete prima cambiare il separatore decimale con il punto")
                        Case "ANGLAIS"
                            Return ("You must first change your decimal separator ")


                        Case Else
                            Return ("You must first change your decimal separator ")
                    End Select

                Case "Pour cela aller dans le menu <Démarrer> - <Paramètres> - <Panneau de configuration>"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Para esto, ir en el menu <Démarrer> - < Paramètres> - <Panneau de configuration>")
                        Case "ITALIEN"
                            Return ("Per questo andare nel menu <Avvio> - <Parametri> - <Panetto di controlo>")
                        Case "ANGLAIS"
                            Return ("To do that, you must click <Start> - < Settings> - <Control Panel>")


                        Case Else
                            Return ("To do that, you must click <Start> - < Settings> - <Control Panel>")
                    End Select

                Case "et cliquez l'icône 'Paramètres clients'"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("y tocar el icono <PARAMETRES REGIONAUX>")
                        Case "ITALIEN"
                            Return ("e cliccare sull'icona <Parametri Regionali>")
                        Case "ANGLAIS"
                            Return ("and click on the icon <Regional Settings>")
                        Case Else
                            Return ("and click on the icon <Regional Settings>")
                    End Select

                Case "Vous pourrez alors changer le symbole décimal !"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Entonces puede cambiar el sistema decimal")
                        Case "ITALIEN"
                            Return ("Adesso potete cambiare il separatore decimale !")
                        Case "ANGLAIS"
                            Return ("then you will be able to change the decimal symbol")
                        Case Else
                            Return ("then you will be able to change the decimal symbol")
                    End Select
                Case "Vous devez d'abord changer votre format date en jj/MM/aaaa"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Primero, tiene que cambiar el formato de fecha en jj/MM/aaaa")
                        Case "ITALIEN"
                            Return ("Dovete prima modificare il formato data in gg/MM/yyyy""")
                        Case "ANGLAIS"
                            Return ("You must first change your date format to dd/MM/yyyy")
                        Case Else
                            Return ("You must first change your date format to dd/MM/yyyy")
                    End Select
                Case "Vous pourrez alors changer le format de date !"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Entonces puede cambiar el formato de fecha")
                        Case "ITALIEN"
                            Return ("Adesso potete modificare il formato della data")
                        Case "ANGLAIS"
                            Return ("then, you will be able to change the date format !")
                        Case Else
                            Return ("then, you will be able to change the date format !")
                    End Select
                Case "Contactez-nous pour savoir comment l'ajouter à votre application"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Se puede poner en contacto con nosotros para saber como anadirlo a su aplicacion")
                        Case "ITALIEN"
                            Return ("Contattateci per sapere come aggiungerion al vostro programma")
                        Case "ANGLAIS"
                            Return ("Contact us to know how to include this database in your application")
                        Case Else
                            Return ("Contact us to know how to include this database in your application")
                    End Select
                Case "Base endommagée"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            Return ("Unable to open then database")
                        Case "ITALIEN"
                            Return ("Database danneggiato")
                        Case "ANGLAIS"
                            Return ("Unable to open then database")

                        Case Else
                            Return ("Unable to open then database")
                    End Select

                Case "Relancez l'application pour valider le mot de passe !"
                    Select Case ancienneLangue
                        Case "ESPAGNOL"
                            ' Spanish and Italian keep the French wording for this message.
                            Return (texte)
                        Case "ITALIEN"
                            Return (texte)
                        Case "ANGLAIS"
                            Return ("Launch again the program to valid the password")
                        Case Else
                            Return ("Launch again the program to valid the password")
                    End Select

                Case Else
                    ' Texts that are not in the fixed list go through the normal table lookup with
                    ' default options.
                    Return (Traduire(texte, False, False, ""))
            End Select
        End If

    End Function

    ''' <summary>
    ''' Returns the display name of a parameter row in the chosen language. It finds the row's Code_
    ''' column in nomTable by its French Nom, then asks RenvoieNom for the name of that code. If
    ''' several rows match, the last code wins. When no row matches, RenvoieNom gives Nothing, or
    ''' anything throws, the name passed in is returned. Exceptions are logged.
    ''' </summary>
    Function TraduireParametre(ByVal nom As String, ByVal nomTable As String) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim numeroEnregistrement As String = ""
        Dim nomDansLangueChoisie As String

        Try
            ' nomTable is used both as the table name and as the suffix of the code column, so the
            ' table must have a column named Code_ plus its own name.
            Dim SQL As String = "Select Code_" & nomTable & " from " & nomTable & " where Nom = '" & Replace(nom, "'", "''") & "'"


            For Each datarow As Object In myBaseConnector.GetAllLignes(SQL)
                numeroEnregistrement = datarow.Item(0)
            Next


            If numeroEnregistrement = "" Then
                nomDansLangueChoisie = nom
            Else
                nomDansLangueChoisie = RenvoieNom(numeroEnregistrement, nomTable, "", "", "", False, True, False, "")
            End If

            If IsNothing(nomDansLangueChoisie) Then nomDansLangueChoisie = nom
            Return nomDansLangueChoisie

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return (nom)

    End Function

    ''' <summary>
    ''' True as soon as one character has a code above 255, meaning it lies outside the single-byte
    ''' Latin-1 range. An empty text gives False. The text must not be Nothing, because ToCharArray
    ''' is called on it.
    ''' </summary>
    Function ContainsUnicodeCharacter(ByVal texte As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        For Each c As Char In texte.ToCharArray

            If AscW(c) > 255 Then

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' True when a name stored in the base is the one the code writes as an identifier: case, accents
    ''' and all but letters and digits are ignored, so "Veau de lait finition" is VEAU_DE_LAIT_FINITION.
    ''' </summary>
    Public Function EstMemeNom(ByVal nomBase As String, ByVal identifiant As String) As Boolean
        ' Normalises each side the same way: accents off, letters and digits kept, upper case. So
        ' "Crème-brûlée" and "CREME_BRULEE" both become "CREMEBRULEE". Accented letters that
        ' SansAccents does not list remain and still count as letters.
        Dim simplifie = Function(chaine As String) New String(SansAccents(chaine).Where(Function(c) Char.IsLetterOrDigit(c)).ToArray()).ToUpperInvariant()
        Return simplifie(nomBase) = simplifie(identifiant)
    End Function

    ''' <summary>
    ''' The name without the characters that a file name may not hold (\ / : * ? and the like).
    ''' </summary>
    Public Function NomFichierValide(ByVal nom As String) As String
        ' Concatenating with "" turns Nothing into an empty string. Splitting on the invalid
        ' characters and joining the pieces drops those characters, so "a/b:c" gives "abc".
        Return String.Concat((nom & "").Split(IO.Path.GetInvalidFileNameChars()))
    End Function

End Module
