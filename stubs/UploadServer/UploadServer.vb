' Stand-in for the upload server that HttpUploader posts to: it reads the multipart form (fields
' Chemin, NomFichier, Login, Pwd and the file part upfile), keeps the file under Dossier/Chemin and
' answers "ok" when Login and Pwd match its settings.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module UploadServer
    ' Latin-1 maps each byte to one character, so the body can be cut as text and the file bytes
    ' come back unchanged.
    ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Sub Main()
        Dim reglages = ConfigurationManager.AppSettings
        Dim ecoute As New HttpListener()
        ecoute.Prefixes.Add("http://127.0.0.1:" & reglages("Port") & "/")
        ecoute.Start()
        Console.WriteLine("UploadServer : http://127.0.0.1:" & reglages("Port") & "/")
        Do
            Dim contexte = ecoute.GetContext()
            Dim reponse As String
            Try
                reponse = Recoit(contexte.Request, reglages("Login"), reglages("Pwd"), reglages("Dossier"))
            Catch ex As Exception
                reponse = "erreur : " & ex.Message
            End Try
            Console.WriteLine(contexte.Request.RawUrl & " -> " & reponse)
            Dim octets = Encoding.UTF8.GetBytes(reponse)
            contexte.Response.ContentLength64 = octets.Length
            contexte.Response.OutputStream.Write(octets, 0, octets.Length)
            contexte.Response.Close()
        Loop
    End Sub

    Function Recoit(requete As HttpListenerRequest, login As String, pwd As String, dossier As String) As String
        Dim delimiteur = "--" & requete.ContentType.Substring(requete.ContentType.IndexOf("boundary=") + 9)
        Dim corps As String
        Using lecteur As New StreamReader(requete.InputStream, Latin1)
            corps = lecteur.ReadToEnd()
        End Using
        Dim champs As New Dictionary(Of String, String)
        Dim fichier As String = Nothing
        For Each partie In corps.Split({delimiteur}, StringSplitOptions.None).Skip(1)
            If partie.StartsWith("--") Then Exit For
            ' Lines end in CRLF or, from Mono, in LF alone: the line break after the delimiter tells.
            Dim fin = If(partie.StartsWith(vbCrLf), vbCrLf, vbLf)
            Dim blanc = partie.IndexOf(fin & fin)
            Dim valeur = partie.Substring(blanc + 2 * fin.Length)
            If valeur.EndsWith(fin) Then valeur = valeur.Substring(0, valeur.Length - fin.Length)
            Dim nom = Regex.Match(partie.Substring(0, blanc), "; name=""([^""]*)""").Groups(1).Value
            If nom = "upfile" Then fichier = valeur Else champs(nom) = Encoding.UTF8.GetString(Latin1.GetBytes(valeur))
        Next
        If champs("Login") <> login OrElse champs("Pwd") <> pwd Then Return "refuse"
        If fichier Is Nothing Then Return "pas de fichier"
        Dim cible = Path.Combine(dossier, champs("Chemin"))
        Directory.CreateDirectory(cible)
        File.WriteAllBytes(Path.Combine(cible, champs("NomFichier")), Latin1.GetBytes(fichier))
        Return "ok"
    End Function
End Module
