' Writes the export lines of a composed product to a text file in the temporary Formulation folder
' and returns that file's path. ExtraireCDC first settles which recipe parameters to use: the ones
' passed in, else the product's current recipe, else the ones loaded from the repository by code.
' If none is found, it shows a translated message and returns an empty string. It then picks a
' file name that does not yet exist, asks the inherited ExtraireProduit for the lines, and writes
' them one per line.
Imports System.IO
Imports LansaTro.Produits
Imports System.Reflection

Namespace Evremex.Model
Public Class ExportProduitOptimisationLibra
    Inherits ExportProduitOptimisation

#Region "Constructeurs"
#End Region

#Region "Proprietes"
#End Region

#Region "Methodes"

#Region "Publiques"

    ''' <summary>
    ''' renvoie le chemin du fichier
    ''' ON MET TOUTES LES OPTIONS DE COULEUR EN ST
    ''' </summary>
    ''' <param name="cdc"></param>
    ''' <param name="ouverture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function ExtraireCDC(ByVal produitCompose As Produits.Model.ICompatibiliteProduit, Optional ByVal cdc As DAO.EvremexRecetteParametres = Nothing, Optional ByVal ouverture As Boolean = True, Optional ByVal codeParam As Integer = 0) As String
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If IsNothing(cdc) Then
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
            If Not IsNothing(produitCompose.EvremexEnCours) Then
                cdc = produitCompose.EvremexEnCours
            Else
                Dim repository = LansaTro.Evremex.Model.EvremexService.RenvoieRepository
                If codeParam = 0 AndAlso Not IsNothing(produit.EvremexEnCours) Then codeParam = produit.EvremexEnCours.Code_evremex_recette_parametres
                cdc = repository.RecetteRepository.GetElementById(codeParam)
            End If
            ' Callers get an empty string instead of a path when no recipe is found, so they must
            ' check for it before using the result.
            If IsNothing(cdc) Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Impossible de charger le produit"))
                Return ""
            End If
        End If

        'nouveau nom : unique par produit'

        Dim rep As String = Declarations.REP_TEMP & "Formulation"
        If Not Directory.Exists(rep) Then Directory.CreateDirectory(rep)

        Dim destinationFileName As String = rep & "\" & NomFichierValide(produitCompose.Nom) & ".txt"

        ' For a product named Lait, if Lait.txt exists the loop tries Lait1.txt, Lait2.txt and so
        ' on and keeps the first absent name, so an earlier export of the same product is not
        ' overwritten.
        If File.Exists(destinationFileName) Then
            Dim bonNomdefichier As Boolean = False
            Dim i As Integer = 1
            While Not bonNomdefichier
                destinationFileName = rep & "\" & NomFichierValide(produitCompose.Nom) & i & ".txt"
                If Not File.Exists(destinationFileName) Then
                    bonNomdefichier = True
                Else
                    i = i + 1
                End If

            End While
        End If

        Dim stringExports As List(Of String) = ExtraireProduit(produitCompose, cdc, True)

        Using monStreamWriter As New StreamWriter(destinationFileName, False)
            For Each s In stringExports
                monStreamWriter.WriteLine(s)
            Next
        End Using

        Return destinationFileName
    End Function

#End Region


#End Region

End Class
End Namespace
