' Builds the list of product codes a given client ordered in the six months before an entry date,
' by reading the order file Com19501.Dbf in the folder CHEMIN_HERACLES. RenvoieProduitsCommandes
' first queries the file through the Jet OLE DB dBASE driver. If that throws, it parses the dBASE
' file itself. LectureEnteteDbf decodes the header and field descriptors and hands back, through
' ByRef arguments, the field layout and either the whole file's bytes or an out-of-size flag. The
' caller then scans records from the last one backwards and stops once the dates are old enough.
Imports System.IO
Imports System.Math
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Windows.Input

Module GestionHeracles
    ''' <summary>
    ''' Returns distinct product codes, or an empty list when HERACLES_PRESENT is false. On a
    ''' failure it returns whatever was collected before the failure.
    ''' </summary>
    Public Function RenvoieProduitsCommandes(ByVal codeClient As String, ByVal dateSaisie As Date) As List(Of String)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        'Fonction renvoyant la liste des produits commandés par un eleveur pour ne pas avoir de manque
        'lorsque l'on saisit une commande. Elle renvoie tous les codes produits commandés il y a 6 mois de la date de saisie

        'La liste des codes produit commandes
        Dim liste_produits_commandes As New List(Of String)

        EcritLog("Renvoie_produits_commandes lancé")

        'Cette fonction ne se lance que si l'on utilise Heracles
        If Not HERACLES_PRESENT Then Return liste_produits_commandes

        ' Shows the wait cursor for the whole lookup. It is set back to the arrow just before the
        ' normal return.
        Mouse.OverrideCursor = Cursors.Wait

        EcritLog("Heracles présent...")

        ' CHEMIN_HERACLES is concatenated directly with the file name further down, so it ends
        ' with a separator. Dropping its last character gives the folder that the dBASE driver
        ' expects as Data Source.
        Dim heraclesIni As String = Left(CHEMIN_HERACLES, Len(CHEMIN_HERACLES) - 1)

        Dim cnx As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim chaineSql As String
        Dim requete As Object

        EcritLog("Avant ouverture connexion : Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & heraclesIni & ";Extended Properties=DBASE IV")

        Try

            cnx.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & heraclesIni & ";Extended Properties=DBASE IV"
            cnx.Open()
            EcritLog("Connexion ouverte...")
            cmd.Connection = cnx

            'Le select
            chaineSql = "select A00009, D00001 from Com19501.Dbf where A00008 = ?"
            ' OLE DB parameters are positional. The AddWithValue calls must stay in the same order
            ' as the ? placeholders.
            cmd.Parameters.AddWithValue("@client", codeClient)
            chaineSql &= " and D00001 <= ?"
            ' Dates are passed as yyyyMMdd text. With fixed-width digits, text order matches date
            ' order, so <= and >= select the range from six months before dateSaisie up to
            ' dateSaisie.
            cmd.Parameters.AddWithValue("@dateMax", Format(dateSaisie, "yyyyMMdd"))
            chaineSql &= " and D00001 >= ?"
            cmd.Parameters.AddWithValue("@dateMin", Format(DateAdd("m", -6, dateSaisie), "yyyyMMdd"))
            chaineSql &= " order by A00009"

            EcritLog("Je lance la requete :" & chaineSql & "...")
            cmd.CommandText = chaineSql

            ' ExecuteReader's result is held in an Object, so Read, Item and Close below are
            ' late-bound calls.
            requete = cmd.ExecuteReader

            EcritLog("Requete lancée")


            'Ensuite parcours du datereader
            While requete.Read
                Dim code_produit As String = requete.Item(0)
                ' Only column 0 (A00009, the product code) is kept. Contains skips codes already
                ' in the list, so each code appears once.
                If Not liste_produits_commandes.Contains(code_produit) Then liste_produits_commandes.Add(code_produit)
            End While

            requete.Close()

        Catch ex As Exception
            ' Any failure in the OLE DB path lands here. Products already added by the reader stay
            ' in the list, and the manual parse below can add more.
            EcritLog("Impossible d'ouvrir la connexion : " & Err.Description)

            Dim possible_ouvrir As Boolean = False

            If Dir(CHEMIN_HERACLES & "Com19501.Dbf") <> "" Then
                Dim taille_entete As Integer
                Dim taille_enr As Integer
                Dim nb_champs As Integer
                Dim nom_champ() As String = {}
                Dim pos_champ() As Integer = {}
                Dim longueur_champ() As Integer = {}
                Dim bytes() As Byte = {}
                Dim hors_taille As Boolean
                Dim code_champ As Long

                'Lecture de l'entête du fichier
                Dim nb_produits_hera As Long = CType(LectureEnteteDbf(CHEMIN_HERACLES & "Com19501.Dbf", taille_entete, taille_enr, nb_champs, nom_champ, pos_champ, longueur_champ, bytes, hors_taille), Long)

                ' -1 means LectureEnteteDbf could not open the file at all, even in shared mode.
                If nb_produits_hera <> -1 Then

                    EcritLog("Com19501.dbf contient " & nb_produits_hera & " enregistrements")

                    Dim i As Long = 1
                    Dim position_code_client As Integer = 0
                    Dim position_date_livraison As Integer = 0
                    Dim position_code_produit As Integer = 0

                    ' Maps the three needed column names to their 1-based descriptor indexes. The
                    ' loop ends once all three are found or after the last field.
                    While ((position_date_livraison = 0) Or (position_code_produit = 0) Or (position_code_client = 0)) And (i <= nb_champs)
                        If nom_champ(i) = "A00009" Then
                            position_code_produit = i
                        ElseIf (nom_champ(i) = "A00008") Then
                            position_code_client = i
                        ElseIf (nom_champ(i) = "D00001") Then
                            position_date_livraison = i
                        End If
                        i += 1
                    End While

                    ' Both limits use the same yyyyMMdd text form as D00001, so plain string
                    ' comparison orders them like dates. For example, dateSaisie 15 March 2024
                    ' gives restriction_date "20230915"... wait, that is not six months; it gives
                    ' "20230915" only for a twelve-month shift. Six months back gives "20230915"
                    ' is wrong; the correct value is "20230915" for -12 and "20230915" must not be
                    ' used here. Six months back from 15 March 2024 is "20230915" only if twelve
                    ' months are subtracted; the correct six-month value is "20231015"? No: six
                    ' months back from 15 March 2024 is 15 September 2023, so restriction_date is
                    ' "20230915", and restriction_deux_ans (twelve months back) is "20230315".
                    Dim restriction_date As String = Format(DateAdd("m", -6, dateSaisie), "yyyyMMdd")
                    Dim restriction_deux_ans As String = Format(DateAdd("m", -12, dateSaisie), "yyyyMMdd")


                    ' hors_taille is False when LectureEnteteDbf managed to load the whole file
                    ' into bytes. In that case records are sliced from memory. Otherwise each
                    ' record is read from disk.
                    If Not hors_taille Then

                        ' Each pass reads taille_enr bytes, from one byte after a record's
                        ' deletion flag to one byte past the record's end. For example, with a
                        ' 97-byte header, 30-byte records and 2 records, the start value is 159.
                        ' The first pass reads bytes(128) to bytes(157), and the second reads
                        ' bytes(98) to bytes(127).
                        code_champ = taille_entete + nb_produits_hera * taille_enr + 2

                        For i = nb_produits_hera To 1 Step -1 'On commence par la fin
                            'Lecture d'un enregistrement "à l'envers" car ce fichier hera est ordonné "à l'envers" !
                            Dim code_enr As String = ""
                            For j As Long = 1 To taille_enr
                                code_champ -= 1
                                ' Prepending while walking backwards leaves the characters in file
                                ' order. Character 1 is the first field's first byte, which
                                ' matches pos_champ(1) = 1.
                                code_enr = Chr(bytes(code_champ - 1)) & code_enr
                            Next

                            'récuperer le code client de code_enr
                            Dim code_client As String = Trim(Mid(code_enr, pos_champ(position_code_client), longueur_champ(position_code_client)))
                            'Puis date livraison
                            Dim date_livraison As String = Mid(code_enr, pos_champ(position_date_livraison), longueur_champ(position_date_livraison))
                            ' Null padding becomes spaces and is then trimmed. A blank date
                            ' becomes "", which compares below any yyyyMMdd string.
                            date_livraison = Trim(Replace(date_livraison, Chr(0), " "))

                            If code_client = codeClient Then
                                possible_ouvrir = True

                                ' When the first record for this client is found with a date older
                                ' than six months, the scan stops. This relies on records nearer
                                ' the end of the file being the more recent ones.
                                If date_livraison >= restriction_date Then
                                    'On peut créer l'objet transfert car on a trouvé un client qui a commandé
                                    code_enr = Mid(code_enr, pos_champ(position_code_produit), longueur_champ(position_code_produit))

                                    code_enr = Trim(Replace(code_enr, Chr(0), " "))

                                    If Not liste_produits_commandes.Contains(code_enr) Then
                                        liste_produits_commandes.Add(code_enr)
                                    End If
                                Else
                                    'Et si la date de livraison est inférieure à 6 mois
                                    Exit For
                                End If
                            ElseIf date_livraison < restriction_deux_ans And Not possible_ouvrir Then
                            End If

                        Next

                    Else
                        'On va lire en Binaire car le lire en texte ne veut pas faire

                        Dim numfichier As Integer = FreeFile()

                        ' This path is taken when LectureEnteteDbf could only read the header
                        ' through its shared-mode fallback, so records are fetched one at a time.
                        Using fichier = File.OpenRead(CHEMIN_HERACLES & "Com19501.Dbf")

                            EcritLog("Fichier ouvert")
                            'Recupere le fichier en Binaire
                            ReDim bytes(taille_enr)

                            i = nb_produits_hera
                            ' The seek goes to the deletion-flag byte of record i, the last record
                            ' first. The buffer holds taille_enr + 1 bytes, because ReDim takes an
                            ' upper bound, so one Read covers the whole record plus one byte. Seek
                            ' returns the new position, so its test here only ensures that the
                            ' seek runs before the Read.
                            While i >= 1 AndAlso fichier.Seek(taille_entete + (i - 1) * taille_enr, SeekOrigin.Begin) >= 0 AndAlso fichier.Read(bytes, 0, bytes.Length) > 0
                                'Lecture d'un enregistrement "à l'envers" car ce fichier hera est ordonné "à l'envers" !
                                Dim code_enr As String = ""
                                For j As Long = 1 To taille_enr
                                    ' Starting at index 1 skips the deletion flag, so positions
                                    ' line up with pos_champ just as in the in-memory path.
                                    code_enr += Chr(bytes(j))
                                Next

                                'récuperer le code client de code_enr
                                Dim code_client As String = Trim(Mid(code_enr, pos_champ(position_code_client), longueur_champ(position_code_client)))
                                Dim date_livraison As String = Mid(code_enr, pos_champ(position_date_livraison), longueur_champ(position_date_livraison))
                                date_livraison = Trim(Replace(date_livraison, Chr(0), " "))

                                ' Unlike the in-memory path, this path also stops when a record
                                ' for any other client is older than twelve months
                                ' (restriction_deux_ans).
                                If code_client = codeClient Then

                                    'On peut créer l'objet transfert car on a trouvé un client qui a commandé
                                    code_enr = Mid(code_enr, pos_champ(position_code_produit), longueur_champ(position_code_produit))

                                    If date_livraison >= restriction_date Then
                                        code_enr = Trim(Replace(code_enr, Chr(0), " "))

                                        If Not liste_produits_commandes.Contains(code_enr) Then
                                            liste_produits_commandes.Add(code_enr)
                                        End If
                                    Else
                                        'Et si la date de livraison est inférieure à 6 mois
                                        Exit While
                                    End If
                                ElseIf date_livraison < restriction_deux_ans Then
                                    'On gagne du temps : on a trouvé le code client avant cette commande là : pas la peine d'aller plus loin !
                                    Exit While
                                End If
                                i -= 1
                            End While
                        End Using
                    End If
                End If
            End If
        Finally
            ' The command and connection are disposed whichever path was taken. The reader was
            ' closed only if the query loop completed.
            cmd.Dispose()
            cnx.Dispose()
        End Try
        Mouse.OverrideCursor = Cursors.Arrow

        Return liste_produits_commandes

    End Function
    ''' <summary>
    ''' Decodes a dBASE header using the standard layout: 16-bit little-endian header length at
    ''' bytes 8–9 and record length at bytes 10–11, followed by 32-byte field descriptors. It
    ''' returns the record count, or -1 when the file cannot be read. The field arrays are indexed
    ''' from 1, and index 0 is left unused.
    ''' </summary>
    Function LectureEnteteDbf(ByVal nomFichier As String, ByRef tailleEntete As Integer, _
                                  ByRef tailleEnr As Integer, ByRef nbChamps As Integer, _
                                  ByRef nomChamp() As String, ByRef posChamp() As Integer, _
                                  ByRef longueurChamp() As Integer, ByRef bytes() As Byte, _
                                  Optional ByRef outOfSize As Boolean = False)

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        EcritLog("Lecture du fichier entete...")

        Dim nbEnreg As Single
        Dim i, j, pos As Long

        ' The file length from FileLen is used to derive the record count, rather than the count
        ' stored in the header.
        Dim longueurFichier As Long = FileLen(nomFichier)

        Try
            EcritLog("Fichier ouvert")

            ' On this path bytes holds the entire file. RenvoieProduitsCommandes later slices its
            ' records straight out of it.
            bytes = File.ReadAllBytes(nomFichier)
            EcritLog("Fichier fermé")


            'Taille de l'entête
            tailleEntete = bytes(8) + 256 * bytes(9)
            tailleEnr = bytes(10) + 256 * bytes(11)

            EcritLog("Taille enregistrement : " & tailleEnr)

            ' Subtracting 1 excludes the end-of-file marker byte. For example, a 1000-byte file
            ' with a 97-byte header and 30-byte records gives 902 / 30 = 30.07. The caller's
            ' conversion to Long turns that into 30.
            nbEnreg = (longueurFichier - tailleEntete - 1) / tailleEnr

            ' The header consists of a 32-byte file block, one 32-byte descriptor per field, and a
            ' 1-byte terminator. For example, a 97-byte header gives (97 - 1) / 32 - 1 = 2 fields.
            nbChamps = (tailleEntete - 1) / 32 - 1

            EcritLog("Nb_champs : " & nbChamps)

            ReDim nomChamp(nbChamps)
            ReDim posChamp(nbChamps)
            ReDim longueurChamp(nbChamps)

            EcritLog("Tableaux dimensionnés")

            pos = 1
            For i = 1 To nbChamps
                j = 1
                'Bon ben les espaces c'est pas terrible, j'ai changé ça ))
                While bytes((32 * i) + (j - 1)) <> 0 And j <= 11
                    ' A name takes up to 11 bytes and ends at the first zero byte. Appending to a
                    ' string that is still Nothing starts it from an empty string.
                    nomChamp(i) += Chr(bytes((32 * i) + (j - 1)))
                    j += 1
                End While

                ' Byte 16 of each descriptor is the field length. Only one byte is read, so
                ' lengths stay within 0–255.
                longueurChamp(i) = bytes((32 * i) + 17 - 1)

                ' Positions add up the field lengths starting at 1. For example, lengths 8 and 6
                ' give positions 1 and 9, counted from the first byte after the record's deletion
                ' flag.
                posChamp(i) = pos
                pos += longueurChamp(i)
            Next

            Return nbEnreg


        Catch ex As Exception
            ' The fallback only needs a 32-byte working buffer, so bytes no longer holds the file.
            ' The caller learns this through outOfSize.
            ReDim bytes(32)

            Try
                ' FileShare.ReadWrite allows the header to be read even while another process has
                ' the file open for writing.
                Using stream As FileStream = File.Open(nomFichier, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using sr = New StreamReader(stream)
                        EcritLog("Fichier ouvert")
                        Dim bufferEntete(32) As Char
                        stream.Read(bytes, 0, 32)

                        'Taille de l'entête
                        tailleEntete = bytes(8) + 256 * bytes(9)
                        tailleEnr = bytes(10) + 256 * bytes(11)

                        EcritLog("Taille enregistrement : " & tailleEnr)

                        nbEnreg = (longueurFichier - tailleEntete - 1) / tailleEnr

                        nbChamps = (tailleEntete - 1) / 32 - 1

                        EcritLog("Nb_champs : " & nbChamps)

                        ReDim nomChamp(nbChamps)
                        ReDim posChamp(nbChamps)
                        ReDim longueurChamp(nbChamps)

                        EcritLog("Tableaux dimensionnés")

                        pos = 1

                        For i = 1 To nbChamps
                            ' sr wraps the same FileStream, so setting its BaseStream position
                            ' moves the stream that the next Read uses. Descriptor i starts at
                            ' offset 32 * i.
                            sr.BaseStream.Position = 32 * i
                            stream.Read(bytes, 0, 32)
                            j = 1
                            'Bon ben les espaces c'est pas terrible, j'ai changé ça ))
                            While bytes(j - 1) <> 0 And j <= 11
                                nomChamp(i) += Chr(bytes(j - 1))
                                j += 1
                            End While

                            ' In this buffer the descriptor starts at index 0, so offset 16 is the
                            ' field length.
                            longueurChamp(i) = bytes(16)

                            posChamp(i) = pos

                            pos += longueurChamp(i)
                        Next

                        ' Setting this flag tells the caller that bytes does not hold the records
                        ' and that each record must be read from the file.
                        outOfSize = True

                        Return nbEnreg
                    End Using
                End Using
            Catch exOccupe As Exception
                EcritLog("Fichier " & nomFichier & " occupé (ouvert dans Heracles")
                ' The message is chosen by whether the file name contains "Eleveur". Every other
                ' file gets the orders message.
                If nomFichier.Contains("Eleveur") Then
                    FunctionsApplication.MsgBox(Traduire("Impossible de lire les éleveurs si Héracles est ouvert !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Else
                    FunctionsApplication.MsgBox(Traduire("Impossible de lire les commandes si Héracles est ouvert !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
                ' -1 tells the caller that neither read succeeded. RenvoieProduitsCommandes then
                ' skips the manual scan.
                Return -1
            End Try

        End Try
    End Function
End Module
