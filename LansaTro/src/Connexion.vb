Imports LansaTro.Services.Connexion

''' <summary>
''' The site functions the screens call by name. The site is reached through GestionConnexion
''' (SFTP for synchronisation, else HTTPS or FTP): a folder given as a site address, e.g.
''' ControleURLAccessibleEcriture(...) &amp; "/clients/x/", is read as the folder "clients/x". The
''' address of the site root is "/"; "" means the site cannot be reached. A full address
''' ("http://...") is read directly.
''' </summary>
Public Module Connexion

    Private Const RACINE_SITE As String = "/"

    ''' <summary>"clients/x" from "/clients/x/", "//clients/x" or "clients\x".</summary>
    Private Function Dossier(ByVal chemin As String) As String
        Dim resultat As String = (chemin & "").Replace("\", "/")
        While resultat.Contains("//")
            resultat = resultat.Replace("//", "/")
        End While
        Return resultat.Trim("/"c)
    End Function

    Private Function EstAdresseComplete(ByVal chemin As String) As Boolean
        Return (chemin & "").Contains("://")
    End Function

    ''' <summary>
    ''' The site root when the site accepts a file (synchronisation goes through SFTP), else "".
    ''' </summary>
    Public Function ControleURLAccessibleEcriture(ByVal type As Declarations.URLEcriture) As String
        Return If(GestionConnexion.ValiderPossibiliteEcriture(type = Declarations.URLEcriture.Synchronisation), RACINE_SITE, "")
    End Function

    Public Function ControleURLAccessibleLecture() As String
        Return If(GestionConnexion.ValiderPossibiliteLecture(), RACINE_SITE, "")
    End Function

    ''' <summary>
    ''' Where the files of a kind are read: the public update address for the published setups,
    ''' the site root otherwise.
    ''' </summary>
    Public Function RenvoieURL(ByVal type As Declarations.URLEcriture) As String
        If type = Declarations.URLEcriture.SolviviaFtpPublique Then Return Model.Connexion.URLManager.GetUrlUpdate()
        Return RACINE_SITE
    End Function

    Public Function EcritureFichier(ByVal cheminFichierLocal As String, ByVal nomFichier As String, ByVal dossierSite As String, Optional ByVal synchro As Boolean = False) As Boolean
        Return GestionConnexion.EcritureFichier(cheminFichierLocal, Dossier(dossierSite), nomFichier, synchro)
    End Function

    Public Function LectureFichier(ByVal dossierSite As String, ByVal nomFichier As String, ByVal repertoireLocal As String, Optional ByVal synchro As Boolean = False) As Boolean
        Return GestionConnexion.LectureFichier(Dossier(dossierSite), nomFichier, repertoireLocal, synchro)
    End Function

    ''' <summary>
    ''' Copies the file into the local folder under its own name, from a full address or from the
    ''' site.
    ''' </summary>
    Public Function LectureFichierInternet(ByVal adresse As String, ByVal nomFichier As String, ByVal repertoireLocal As String, Optional ByVal synchro As Boolean = False) As Boolean
        If Not EstAdresseComplete(adresse) Then Return LectureFichier(adresse, nomFichier, repertoireLocal, synchro)
        Try
            If Not adresse.EndsWith("/") Then adresse &= "/"
            Using client As New Net.WebClient
                client.DownloadFile(adresse & nomFichier, IO.Path.Combine(repertoireLocal, nomFichier))
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    Public Function EffaceFichierFTP(ByVal dossierSite As String, ByVal nomFichier As String) As Boolean
        Return GestionConnexion.EffacerFichier(Dossier(dossierSite), nomFichier)
    End Function

    Public Function LectureListeFichiers(ByVal dossierSite As String, ByVal masque As String) As List(Of BaseInfo)
        Return GestionConnexion.LectureListeFichiers(Dossier(dossierSite), masque)
    End Function

    Public Function EnvoieMessageParMail(ByVal adresseMail As String, ByVal sujetMail As String, ByVal corpsMail As String, Optional ByVal nomFichierJointMail As String = "", Optional ByVal saveit As Boolean = False, Optional ByVal silencieuse As Boolean = False, Optional ByVal nomFichierJointMail2 As String = "") As Boolean
        Return GestionMail.EnvoieMessageParMail(adresseMail, sujetMail, corpsMail, nomFichierJointMail, saveit, silencieuse, nomFichierJointMail2)
    End Function
End Module
