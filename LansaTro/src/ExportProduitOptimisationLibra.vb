' Writes a product's extracted lines to a text file in the Formulation folder under REP_TEMP and
' returns the file's path. When no EvremexCDC is passed, one is loaded through
' CDCEleveurModel.ChargerFromBase using the product Id. If that load yields Nothing, a message is
' shown and an empty string is returned. The file is named after the product, with a counter
' appended so no existing file is overwritten, and it may be opened afterwards.
Imports System.IO

Partial Public Class ExportProduitOptimisationLibra
    Inherits ExportProduitOptimisation

#Region "Public"
    Public Overrides Function ExtraireCDC(ByVal produitCompose As Produits.Model.ICompatibiliteProduit, Optional ByVal cdc As EvremexCDC = Nothing, Optional ByVal ouverture As Boolean = True, Optional cdcModel As CDCEleveurModel = Nothing) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cheminDestination As String

        If IsNothing(cdc) Then
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim modeleCDC As New CDCEleveurModel
            cdc = modeleCDC.ChargerFromBase(produitCompose.Id)
            If IsNothing(cdc) Then
                MsgBox(GestionTraduction.Traduire("Impossible de charger le produit"))
                Return ""
            End If
        End If

        ' REP_TEMP is joined without a separator, so it must end with one. The folder is created
        ' on first use.
        Dim repFormulation As String = REP_TEMP & "Formulation"
        If Directory.Exists(repFormulation) = False Then Directory.CreateDirectory(repFormulation)

        ' Characters not allowed in a file name, slashes among them, are removed from the name.
        cheminDestination = repFormulation & "\" & NomFichierValide(produitCompose.Nom) & ".txt"

        ' The counter starts at 1 and stops at the first free name; with Mix.txt and Mix1.txt
        ' taken, the file becomes Mix2.txt.
        If File.Exists(cheminDestination) Then
            Dim newNom As Boolean = False
            Dim i As Integer = 1
            While newNom = False
                cheminDestination = repFormulation & "\" & NomFichierValide(produitCompose.Nom) & i & ".txt"
                If Not File.Exists(cheminDestination) Then newNom = True
                i += 1

            End While
        End If

        Dim listeProduits As List(Of String) = ExtraireProduit(produitCompose, cdc, True)

        Using writer As New StreamWriter(cheminDestination, False)
            For Each ligne As String In listeProduits
                writer.WriteLine(ligne)
            Next

        End Using

        If (ouverture) Then
            ' Process.Start on a file path opens it with the application associated with .txt
            ' files.
            System.Diagnostics.Process.Start(cheminDestination)
        End If

        Return cheminDestination
    End Function

#End Region

End Class
