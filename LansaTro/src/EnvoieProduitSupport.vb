''' <summary>
''' Copies the prepared archive into the support folder. ValiderEnvoie first checks that the folder
''' is set and exists.
''' </summary>
Public Class EnvoieProduitSupport
    Implements IEnvoieProduit

    Public Sub EnvoyerProduit(ByVal preparation As PrepareEnvoieProduit) Implements IEnvoieProduit.EnvoyerProduit
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' File.Copy without the overwrite flag throws if the archive is already in RepSupport.
        ' Both paths are joined with "/".
        System.IO.File.Copy(preparation.ArchivePath & "/" & preparation.ArchiveName, preparation.RepSupport & "/" & preparation.ArchiveName)
        MsgBox(preparation.ArchiveName & " : " & Traduire("Fichier copié dans " & preparation.RepSupport & " !"))
    End Sub

    Public Function ValiderEnvoie(ByVal preparation As PrepareEnvoieProduit) As Boolean Implements IEnvoieProduit.ValiderEnvoie
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Returns False with no message, unlike the mail variant, which warns the user.
        If preparation.RepSupport = "" Then Return False
        'Il faut au minimum le lecteur
        If Not IO.Directory.Exists(preparation.RepSupport) Then Return False
        Return True
    End Function
End Class
