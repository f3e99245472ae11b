' Reads a formulation export and turns it into a list of TableauLibra entries, each holding its
' Nutriment list. ImporterFichier reads the file's first line to pick the format. A line starting
' with "<" goes to the Galderex XML reader. A tab-separated line with 4 or 5 fields goes to
' ImporterDepuisLibra, which then rereads the whole file itself. Both importers look up the
' regional products and formulation parameters from the repositories, number the entries from 1,
' and colour entries and nutrients by how well each file code matched. The only state shared
' between methods is the file path given to the constructor.
Imports LansaTro.Libra.Model

Namespace Libra.Model
Public Class LibraController

    ''' <summary>
    ''' Path of the file to import, set once by the constructor and reopened by every import method.
    ''' </summary>
    Private _nomFichier As String

#Region "Constructores"
    Public Sub New(nomFichier As String)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _nomFichier = nomFichier

    End Sub
#End Region
#Region "Public Functions"
    ''' <summary>
    ''' Returns Nothing when the format is unknown, after showing a translated message; otherwise
    ''' returns the chosen importer's result.
    ''' </summary>
    Public Function ImporterFichier() As List(Of TableauLibra)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Using file = New System.IO.StreamReader(_nomFichier)
            ' The file is read here only to get its first line; the importers open it again by
            ' path. An empty file gives one empty string, so FirstOrDefault is never Nothing here.
            Dim lines = file.ReadToEnd().Split(Chr(13)).ToList
            ' Example: an empty first line has no "<" and splits into 1 field, so it maps to none
            ' and the user sees the failure message.
            Select Case RenvoieTypeImport(lines.FirstOrDefault)
                Case TypeImport.dospflibra
                    Return ImporterDepuisLibra(True)
                Case TypeImport.dosprlibra
                    Return ImporterDepuisLibra(False)
                Case TypeImport.galderex
                    Return ImporterDepuisGalderex()
                Case TypeImport.none
                    MsgBox(GestionTraduction.Traduire("Échec de récupération"))
                    Return Nothing
            End Select
        End Using
        Return Nothing
    End Function
#End Region
#Region "Private Functions"
    ''' <summary>
    ''' Only the first line decides the format. "F01\tName\tN1\tProtein\t12.5" has 5 tab fields and
    ''' gives dospflibra; "F01\tx\tN1\t12.5" has 4 and gives dosprlibra.
    ''' </summary>
    Private Function RenvoieTypeImport(premiereLigne As String) As TypeImport
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' XML content is recognised by its leading "<" and goes to the Galderex reader.
        If premiereLigne.StartsWith("<") Then Return TypeImport.galderex
        Dim lignesProd = premiereLigne.Split(Chr(9)).ToList
        If lignesProd.Count = 4 Then Return TypeImport.dosprlibra
        If lignesProd.Count = 5 Then Return TypeImport.dospflibra
        Return TypeImport.none
    End Function
    Private Function EstFichierValide() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    End Function
#End Region

#Region "Importer Fichier Libra"

    ''' <summary>
    ''' _dospf selects the 5-column layout (formula name and nutrient name columns present) over the
    ''' 4-column one. Rows sharing a formulation code merge into one TableauLibra. Returns Nothing
    ''' if the file is missing or the outer read fails.
    ''' </summary>
    Private Function ImporterDepuisLibra(_dospf As Boolean) As List(Of TableauLibra)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim listeCodeNutriments As New List(Of Integer)
        Dim listeCodeProduits As New List(Of String)
        Dim listeProduitsRetour As New List(Of TableauLibra)

#Region "Index des colonnes de fichier"
        ' Product colour: 1 when the formulation code is found among regional products, 2 when it
        ' is not.
        Dim couleur = 2
        ' Running counter that gives each new formulation its Numero, starting at 1.
        Dim NewNum As Integer = 0
        'index des colonnes VAL_CARACT
        Dim indexCodeFormulation = 0
        Dim indexCodeFormulationZut = 1
        Dim indexCodeNutrimentZut = 2
        Dim indexCodeNutriment = 3
        'index des colonnes elements_val_caract
        Dim indexValeurCompo = 4
#End Region
#Region "Index Dosrp"
        ' 4-column layout: formulation code 0, nutrient code 2, value 3. Column 1 is not read, and
        ' there is no formula-name column.
        If Not _dospf Then
            indexCodeFormulation = 0
            indexCodeNutriment = 2
            indexValeurCompo = 3
        End If
#End Region

        Dim listeFormulesAChercher As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        Dim listeElementsParamAChercher = NutrimentRepository.GetElementsFormulation

        ' Dir returns an empty string when the path does not exist, which skips straight to Return
        ' Nothing.
        If Dir(_nomFichier, FileAttribute.Normal) <> "" Then
            Try
                Dim lig As String
                Dim Char_ As String
                Using sr As New System.IO.StreamReader(_nomFichier, System.Text.Encoding.Default)
                    While sr.EndOfStream = False
                        lig = sr.ReadLine()
                        Dim listeElements = New List(Of String)
                        If lig <> "" Then

                            ' Hand-made tab splitter. The inner loop moves K to the next tab and
                            ' the For's Next steps past it. Example: "A\t\tB" gives "A", "", "B".
                            ' A trailing tab adds no empty field, because the loop ends first.
                            For K As Integer = 1 To Len(lig)
                                Char_ = ""
                                Do While Mid(lig, K, 1) <> Chr(9) And K <= Len(lig)
                                    Char_ += Mid(lig, K, 1)
                                    K = K + 1
                                Loop
                                listeElements.Add(Char_)
                            Next
                            Try
                                ' Rows with 4 or 5 fields are accepted in either mode. With _dospf
                                ' and only 4 fields, index 4 is absent, so the value is skipped at
                                ' the Count check below.
                                If listeElements.Count = 5 Or listeElements.Count = 4 Then
                                    Dim newProd As New TableauLibra
                                    Dim ajouteProduit As Boolean
                                    ' listeCodeProduits records every formulation code already
                                    ' seen, so each code yields exactly one TableauLibra.
                                    If Not listeCodeProduits.Contains(listeElements(indexCodeFormulation)) Then
                                        listeCodeProduits.Add(listeElements(indexCodeFormulation))
                                        ajouteProduit = True
                                        newProd.ListeNutriments = New List(Of Nutriment)
                                        ' Matches the file's formulation code against the regional
                                        ' products loaded once before the read loop.
                                        Dim produitsRegionaux = (From prod In listeFormulesAChercher
                                                               Where prod.Code_formulation = listeElements(indexCodeFormulation)
                                                               Select prod).ToList
                                        couleur = 1
                                        If produitsRegionaux.Count = 0 Then couleur = 2
                                        NewNum += 1
                                        newProd.Numero = NewNum
                                        newProd.Code_formulation = listeElements(indexCodeFormulation)
                                        ' 4-column files carry no formula name, so the regional
                                        ' product's Nom is used, or the raw code when no regional
                                        ' product matches.
                                        If Not _dospf Then
                                            If produitsRegionaux.Count > 0 Then
                                                newProd.Formule = produitsRegionaux.First.Nom
                                            Else
                                                newProd.Formule = listeElements(indexCodeFormulation)
                                            End If

                                        Else
                                            newProd.Formule = listeElements(indexCodeFormulationZut)
                                        End If

                                    Else
                                        ' The code was seen before, so the entry already in the
                                        ' return list is reused; it is unique because codes are
                                        ' added once.
                                        newProd = (From source In listeProduitsRetour
                                                   Where source.Code_formulation = listeElements(indexCodeFormulation)
                                                   Select source).SingleOrDefault
                                        ajouteProduit = False
                                    End If
                                    ' Added before the row's nutrient is read, so a row that fails
                                    ' below leaves the formula in the list for its later rows.
                                    If ajouteProduit Then
                                        listeProduitsRetour.Add(newProd)
                                    End If
                                    ' When two parameters share a formulation code, the first by
                                    ' display order is used.
                                    Dim paramNutriment As ParametresNutriment = (From nut As ParametresNutriment In listeElementsParamAChercher
                                                                                                      Where nut.Code_formulation = listeElements(indexCodeNutriment)
                                                                                                      Select nut).OrderBy(Function(nut) nut.Ordre_affichage).FirstOrDefault

                                    Dim nouveauNutriment As New Nutriment
                                    ' Colour 2 marks a nutrient with no usable parameter. It gets
                                    ' a name from the file and is listed with code 0, which the
                                    ' transfer skips.
                                    If IsNothing(paramNutriment) OrElse IsNothing(paramNutriment.NutrimentX) Then
                                        nouveauNutriment.Couleur = 2
                                        If _dospf Then
                                            nouveauNutriment.Nom = listeElements(indexCodeNutrimentZut)
                                        Else
                                            nouveauNutriment.Nom = listeElements(indexCodeNutriment)
                                        End If
                                        newProd.ListeNutriments.Add(nouveauNutriment)

                                    Else
                                        ' The nutrient starts as a copy of the parameter's
                                        ' NutrimentX. The branches below only set its colour,
                                        ' possibly its name, and its value.
                                        nouveauNutriment.CopyFrom(paramNutriment.NutrimentX)
                                        If IsNothing(paramNutriment.Code_formulation) Then
                                            If _dospf Then
                                                nouveauNutriment.Nom = listeElements(indexCodeNutrimentZut)
                                            Else
                                                nouveauNutriment.Nom = listeElements(indexCodeNutriment)
                                            End If

                                            nouveauNutriment.Couleur = 2
                                        ElseIf IsNothing(paramNutriment.Coeff_formulation) Then
                                            ' Colour 3: the parameter matched but has no
                                            ' coefficient. Colour 1: both code and coefficient are
                                            ' set.
                                            nouveauNutriment.Couleur = 3
                                        Else
                                            nouveauNutriment.Couleur = 1
                                        End If
                                        ' Guards against a short row, where the value column index
                                        ' is past the last field.
                                        If listeElements.Count > indexValeurCompo Then
                                            ' Val reads only a leading number with a period
                                            ' decimal. A coefficient of "10" turns a file value
                                            ' "12.5" into 125, while "0,5" reads as 0, so the raw
                                            ' file value is stored.
                                            If (Val(paramNutriment.Coeff_formulation) = 0) Then
                                                nouveauNutriment.Valeur = listeElements(indexValeurCompo)
                                            Else
                                                nouveauNutriment.Valeur = listeElements(indexValeurCompo) * Val(paramNutriment.Coeff_formulation)
                                            End If
                                        End If
                                        newProd.ListeNutriments.Add(nouveauNutriment)
                                        ' Collects each distinct Code_nutriment seen in this
                                        ' import.
                                        If Not listeCodeNutriments.Contains(nouveauNutriment.Code_nutriment) Then
                                            listeCodeNutriments.Add(nouveauNutriment.Code_nutriment)
                                        End If
                                    End If
                                    newProd.Couleur = couleur
                                End If
                            Catch ex As Exception
                                ' A bad row is logged and skipped; reading continues with the next
                                ' line.
                                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                            End Try

                        End If
                    End While
                    Return listeProduitsRetour
                End Using
            Catch ex As Exception
                ' Failures outside the per-row handler, such as opening the file, are logged and
                ' lead to Return Nothing below.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If
        Return Nothing
    End Function
#End Region
#Region "Importer fichier galderex"

    ''' <summary>
    ''' Each recipe in the Galderex document becomes one TableauLibra, numbered in document order. A
    ''' recipe is added only after all its characteristics are processed.
    ''' </summary>
    Private Function ImporterDepuisGalderex() As List(Of TableauLibra)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim listeCodeNutriments As New List(Of Integer)
        Dim listeCodeProduits As New List(Of String)
        Dim listeProduitsRetour As New List(Of TableauLibra)

#Region "Index des colonnes de fichier"
        Dim couleur = 2
        Dim valeurDeca = 0
#End Region
        Dim listeFormulesAChercher As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        Dim listeElementsParamAChercher = NutrimentRepository.GetElementsFormulation
        ProduitRegionalRepository.GetListeElementsParam(False, CODE_REGION_BASE, True, True)
        Dim importGalderex As New Galderex.GalderexImport
        Dim lig As Galderex.GalderexSchema


#Region "lecture du fichier"
        ' This call sits outside the Try, so an exception raised while loading the XML reaches the
        ' caller instead of being logged here.
        lig = importGalderex.Importer(_nomFichier)
        Try
            ' One exception ends the whole loop, and the list built so far is returned. By
            ' contrast, the tab import skips only the failing row.
            For Each recette In lig.Recettes
                Dim newProd As New TableauLibra
                newProd.ListeNutriments = New List(Of Nutriment)
                Dim produitsRegionaux = (From prod In listeFormulesAChercher
                                       Where prod.Code_formulation = recette.Code
                                       Select prod).ToList
                ' Same product colour rule as the tab import: 1 if the recipe code matches a
                ' regional product, else 2.
                couleur = 1
                If produitsRegionaux.Count = 0 Then couleur = 2
                valeurDeca += 1
                newProd.Numero = valeurDeca
                newProd.Code_formulation = recette.Code
                ' Unlike the tab import, the name always comes from the recipe's Lib_, even when a
                ' regional product matches.
                newProd.Formule = recette.Lib_
                For Each valCaract In recette.ValCaracts
                    Dim paramNutriment As ParametresNutriment = (From nut As ParametresNutriment In listeElementsParamAChercher
                                                                                      Where nut.Code_formulation = valCaract.Code
                                                                                      Select nut).OrderBy(Function(nut) nut.Ordre_affichage).FirstOrDefault
                    Dim nouveauNutriment As New Nutriment
                    If IsNothing(paramNutriment) OrElse IsNothing(paramNutriment.NutrimentX) Then
                        nouveauNutriment.Couleur = 2
                        ' With no usable parameter, the display name is taken from the first
                        ' matching entry in the document's Caracts list. The name stays unset if
                        ' no entry matches.
                        For Each param In lig.Caracts
                            If param.Code = valCaract.Code Then
                                nouveauNutriment.Nom = param.kki
                                Exit For
                            End If
                        Next
                        newProd.ListeNutriments.Add(nouveauNutriment)

                    Else
                        nouveauNutriment.CopyFrom(paramNutriment.NutrimentX)
                        If IsNothing(paramNutriment.Code_formulation) Then
                            For Each par In lig.Caracts
                                If par.Code = valCaract.Code Then
                                    nouveauNutriment.Nom = par.kki
                                    Exit For
                                End If
                            Next
                            nouveauNutriment.Couleur = 2
                        ElseIf IsNothing(paramNutriment.Coeff_formulation) Then
                            nouveauNutriment.Couleur = 3
                        Else
                            nouveauNutriment.Couleur = 1
                        End If
                        ' As in the tab import, a coefficient that Val reads as 0 keeps the file
                        ' value unchanged.
                        If (Val(paramNutriment.Coeff_formulation) = 0) Then
                            nouveauNutriment.Valeur = valCaract.kkj
                        Else
                            ' Example: kkj 3 with coefficient "2" stores 6.
                            nouveauNutriment.Valeur = valCaract.kkj * Val(paramNutriment.Coeff_formulation)
                        End If
                        newProd.ListeNutriments.Add(nouveauNutriment)
                        If Not listeCodeNutriments.Contains(nouveauNutriment.Code_nutriment) Then
                            listeCodeNutriments.Add(nouveauNutriment.Code_nutriment)
                        End If
                    End If
                Next
                newProd.Couleur = couleur
                ' Added only after all its characteristics succeed; a recipe that throws partway
                ' is left out.
                listeProduitsRetour.Add(newProd)
            Next

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' Returns an empty list, not Nothing, when the document has no recipes or the first recipe
        ' fails.
        Return listeProduitsRetour
#End Region
    End Function
#End Region
End Class
End Namespace
