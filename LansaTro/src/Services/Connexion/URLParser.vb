' Normalises a remote folder and file name pair before either is sent to the server. The folder is
' given a trailing "/" unless it already ends with "/" or "\". The file's content type is derived
' from its extension.
Namespace Services.Connexion
    Public Class URLParser
        Public ReadOnly URL As String
        Public ReadOnly SousDossier As String
        Public ReadOnly NomFichier As String
        Public ReadOnly TypeFichier As String

        Public Sub New(ByVal sousDossierInternet As String, ByVal nomFichierInternet As String)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Examples: "in" becomes "in/", "in\" stays as it is, and an empty string becomes "/".
            ' A Nothing folder throws NullReferenceException.
            If sousDossierInternet.EndsWith("/") = False And sousDossierInternet.EndsWith("\") = False Then sousDossierInternet &= "/"
            SousDossier = sousDossierInternet
            NomFichier = nomFichierInternet

            ' The check ignores case, so "A.TXT" counts as text. Any name that ends with neither
            ' ".txt" nor ".zip" leaves TypeFichier as Nothing.
            If LCase(NomFichier).EndsWith(".txt") Then TypeFichier = "text/plain"
            If LCase(NomFichier).EndsWith(".zip") Then TypeFichier = "application/zip"
        End Sub

    End Class
End Namespace
