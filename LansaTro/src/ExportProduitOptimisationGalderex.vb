' Writes a product's Galderex XML to a new file under the temporary folder and returns its path.
' ExtraireCDC loads the specification from the database when none is given and creates the
' Galderex subfolder if needed. It then picks a file name not yet taken, gets the text from
' GalderexExport, writes it, and optionally opens the file.
Imports System.IO
Imports System.Reflection
Imports LansaTro.Produits.Model

Public Class ExportProduitOptimisationGalderex
    Inherits LansaTro.ExportProduitOptimisation

    Public Overrides Function ExtraireCDC(ByVal produitCompose As ICompatibiliteProduit, Optional cdc As EvremexCDC = Nothing, _
                                          Optional ouverture As Boolean = True, Optional cdcModel As CDCEleveurModel = Nothing) As String

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' With no specification passed, one is loaded by product Id; if that fails, a translated
        ' message is shown and an empty string is returned instead of a path.
        If IsNothing(cdc) Then
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim modelCDC As New CDCEleveurModel
            cdc = modelCDC.ChargerFromBase(produitCompose.Id)
            If IsNothing(cdc) Then
                MsgBox(GestionTraduction.Traduire("Impossible de charger le produit", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                Return ""
            End If
        End If

        Dim rep As String = REP_TEMP & "Galderex"

        If Not System.IO.Directory.Exists(rep) Then
            System.IO.Directory.CreateDirectory(rep)
        End If

        ' Characters not allowed in a file name, slashes among them, are removed from the product
        ' name so the name stays a single file name.
        Dim fileName As String = rep & "\" & NomFichierValide(produitCompose.Nom) & ".xml"

        ' An existing file is never overwritten: for a product named Feed with Feed.xml present,
        ' Feed1.xml, then Feed2.xml and so on are tried until one is free.
        If System.IO.File.Exists(fileName) Then
            Dim isOk As Boolean = False
            Dim increment As Integer = 1
            While Not isOk
                fileName = rep & "\" & NomFichierValide(produitCompose.Nom) & increment & ".xml"
                If System.IO.File.Exists(fileName) Then
                    increment = increment + 1
                Else
                    isOk = True
                End If
            End While
        End If

        Dim exportGalderex As New LansaTro.Galderex.GalderexExport
        Dim texte As String = exportGalderex.ExporterFichier(produitCompose, cdc)

        Using f As New StreamWriter(fileName, False)
            f.WriteLine(texte)
        End Using

        If ouverture = True Then
            ' Opens the file with the application the shell associates with .xml.
            System.Diagnostics.Process.Start(fileName)
        End If

        Return fileName
    End Function


End Class
