' Declares file operations on a store addressed by subfolder and file name: copying to or from a
' local path, deleting files or folders, and listing a subfolder either as BaseInfo entries
' filtered by extension or as plain names.
Namespace Services.Connexion
    Public Interface IConnexion

        Function DownloadFile(sousDossierInternet As String, nomFichierInternet As String, cheminLocal As String) As Boolean
        Function UploadFile(cheminFichierLocal As String, sousDossierInternet As String, nomFichierInternet As String) As Boolean
        Function DeleteFile(sousDossierInternet As String, nomFichierInternet As String) As Boolean
        Function DeleteFolder(sousDossierInternet As String) As Boolean
        Function GetList(sousDossierInternet As String, extension As String) As List(Of BaseInfo)
        Function GetListNoms(sousDossierInternet As String) As List(Of String)

    End Interface
End Namespace
