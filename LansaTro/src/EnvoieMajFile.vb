' Delivers a prepared update archive by copying it into a destination folder. It first clears a
' same-named zip and every text file already there, then copies the archive under its destination
' name, resets the cursor and tells the user where the file went.
Imports System.IO
Imports System.Windows.Input
Imports System.Windows

Public Class EnvoieMajFile
    Implements IEnvoieMaj

    Public Sub EnvoieMaj(ByVal preparation As PreparationMaj, ByVal destinationMAJ As Declarations.Location, ByVal typeMaj As ITypeMAJ) Implements IEnvoieMaj.EnvoieMaj
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Efface les fichiers de même noms
        If preparation.RepDestination <> "" AndAlso Dir(preparation.RepDestination & "\" & preparation.GetNomArchive(typeMaj) & ".zip") <> "" Then
            File.Delete(preparation.RepDestination & "\" & preparation.GetNomArchive(typeMaj) & ".zip")
        End If
        ' Every .txt file in the destination is removed, not only those from this update. Dir()
        ' with no argument continues the enumeration that the patterned call started.
        If preparation.RepDestination <> "" AndAlso Dir(preparation.RepDestination & "\*.TXT") <> "" Then
            Dim fic As String = Dir(preparation.RepDestination & "\*.txt")
            Do While fic <> ""
                File.Delete(preparation.RepDestination & "\" & fic)
                fic = Dir()
            Loop
        End If
        ' The source is the intermediate folder for typeMaj under GetNomArchive, and the target
        ' name comes from GetNomArchiveDestination. When RepDestination is empty, all file steps
        ' are skipped, but the cursor reset and the message below still run.
        If preparation.RepDestination <> "" Then FileCopy(preparation.RenvoieRepInter(typeMaj) & "\" & preparation.GetNomArchive(typeMaj) & ".zip", preparation.RepDestination & "\" & preparation.GetNomArchiveDestination(typeMaj) & ".zip")
        ' Clears any override cursor before the blocking message box appears.
        Mouse.OverrideCursor = Cursors.Arrow
        MsgBox(preparation.GetNomArchiveDestination(typeMaj) & ".zip : " & Traduire("Fichier copié dans " & preparation.RepDestination & " !"))
    End Sub

End Class
