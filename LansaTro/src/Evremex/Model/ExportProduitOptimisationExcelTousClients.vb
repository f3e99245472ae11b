Namespace Evremex.Model
Partial Public Class ExportProduitOptimisationExcelTousClients
    Inherits ExportProduitOptimisationExcel
#Region "Constructeurs"
#End Region

#Region "Proprietes"

    Private mineralEnCours As MineralEvremex

#End Region

#Region "Methodes"

#Region "Publiques"

    ''' <summary>
    ''' renvoie le chemin du fichier, nom de fichier modifié;
    ''' ON MET TOUTES LES OPTIONS DE COULEUR EN ST
    ''' </summary>
    ''' <param name="produit"></param>
    ''' <param name="cdcACalculer"></param>
    ''' <param name="ouverture">Si vrai : ouvre le fichier excel à la fin de l'écriture</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function ExtraireCDC(ByVal produit As Produits.Model.ICompatibiliteProduit, Optional ByVal cdcACalculer As DAO.EvremexRecetteParametres = Nothing, Optional ByVal ouverture As Boolean = True, Optional ByVal codeParam As Integer = 0) As String
        'son nom de titre des fichiers exlcus'
        If IsNothing(produit) Then
            ' The OLE Automation date is appended after the long date so two exports on the same
            ' day get different names, because the time of day sits in its fractional part.
            destinationFileName = "Fichier minéral - " & Date.Now.ToLongDateString & " - " & CStr(Date.Now.ToOADate) & ".xlsx"

        Else
            ' Characters not allowed in a file name, slashes among them, are removed from the
            ' product name.
            destinationFileName = "Fichier minéral - " & NomFichierValide(produit.Nom) & " - " & Date.Now.ToLongDateString & " - " & CStr(Date.Now.ToOADate) & ".xlsx"
        End If

        Dim repository = LansaTro.Evremex.Model.EvremexService.RenvoieRepository
        Dim MineralCon As New MineralController(MineralController.CreerMineralEvremex(repository), repository)
        ' A codeParam of 0 means no recipe parameters were given, so the product's current ones
        ' are used.
        If codeParam = 0 AndAlso Not IsNothing(produit) AndAlso Not IsNothing(produit.EvremexEnCours) Then codeParam = produit.EvremexEnCours.Code_evremex_recette_parametres
        mineralEnCours = MineralCon.GetEvremexByID(codeParam)
        ' A recipe passed in by the caller takes precedence over the one loaded from codeParam.
        If IsNothing(cdcACalculer) Then
            cdcACalculer = repository.RecetteRepository.GetElementById(codeParam)
        End If
        ExtraireCDCLibra("Fichier minéral.xlsx", produit, cdcACalculer, True, ouverture)

        ' Path of the workbook, built from the file name chosen above.
        Return destinationPath & destinationFileName
    End Function
    ''' <summary>
    ''' Only the active sheet is written. It is renamed and filled with the formula, and the method
    ''' always returns True.
    ''' </summary>
    Friend Overrides Function GenererFichierExtraction(ByVal wb As Object) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'j'écris les infos
        'je crée la 1ere feuille
        Dim feuilleBudget = wb.ActiveSheet
        feuilleBudget.Name = "Formule du mineral"
        PrintContenu(feuilleBudget)

        Return True
    End Function
    ''' <summary>
    ''' Rows 1 to 5 hold a fixed label in column 1 and its value in column 2. Options follow from
    ''' row 6, one row per mix, so 3 mixes fill rows 6 to 8 labelled Option 1 to Option 3.
    ''' </summary>
    Private Sub PrintContenu(ByVal feuilleFormule As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim options As New List(Of Integer)

        PrintLigneExcel(feuilleFormule, 1, 1, "Minéral")
        PrintLigneExcel(feuilleFormule, 1, 2, mineralEnCours.Nom)

        PrintLigneExcel(feuilleFormule, 2, 1, "Base")
        PrintLigneExcel(feuilleFormule, 2, 2, mineralEnCours.Combinaison.Base.Nom)

        PrintLigneExcel(feuilleFormule, 3, 1, "Présentation")
        PrintLigneExcel(feuilleFormule, 3, 2, mineralEnCours.Combinaison.Formule.Presentation.Nom)

        PrintLigneExcel(feuilleFormule, 4, 1, "Conditionnement")
        PrintLigneExcel(feuilleFormule, 4, 2, mineralEnCours.Combinaison.Conditionnement.Nom)

        PrintLigneExcel(feuilleFormule, 5, 1, "Volume")
        PrintLigneExcel(feuilleFormule, 5, 2, mineralEnCours.Volume.Nom)

        For i = 0 To mineralEnCours.Combinaison.Mixes.Count - 1
            PrintLigneExcel(feuilleFormule, 6 + i, 1, "Option " & i + 1)
            PrintLigneExcel(feuilleFormule, 6 + i, 2, mineralEnCours.Combinaison.Mixes.Item(i).Nom)
        Next
    End Sub


#End Region


#End Region

End Class
End Namespace
