' Turns one product and its specification into Galderex XML text. ExporterFichier fills the
' instance's schema with one recipe and one characteristic per coded nutrient and serializes it
' into the instance's StringWriter. NettoyerXml then rewrites the first two lines of that output.
' The writer keeps its content between calls, and ExportProduitOptimisationGalderex uses a new
' instance for each file.
Imports System.Xml.Serialization
Imports System.IO


Namespace Galderex
Public Class GalderexExport

    Private schema As GalderexSchema = New GalderexSchema()
    Private sw1 = New StringWriter
    Private xs1 As XmlSerializer = New XmlSerializer(GetType(GalderexSchema))

    Private Function NettoyerXml(textWriter As StringWriter) As String
        Dim texteXml = textWriter.ToString()

        ' Splitting on carriage return leaves each line feed at the start of the next piece, so
        ' joining the pieces keeps the line breaks. The first piece, the XML declaration, is
        ' replaced by a fixed banner comment, so no encoding declaration is written.
        Dim listText As List(Of String) = texteXml.Split(Chr(13)).ToList()
        Dim increment As Integer = 0
        For Each currentText As String In listText

            If increment = 0 Then
                texteXml = "<!-- GALDEREX 3 - © GALDEREX-FORMULATION -->"
                increment += 1
                Continue For
            End If


            If increment = 1 Then
                ' On the root element line, every space-separated token containing xmlns is
                ' dropped, e.g. <Export-Recettes xmlns:xsi=... xmlns:xsd=... Version=... becomes
                ' <Export-Recettes Version=...
                Dim morceaux As List(Of String) = currentText.Split(" ").ToList()
                currentText = ""
                For Each morceau In morceaux

                    If Not morceau.Contains("xmlns") Then
                        If currentText = "" Then
                            currentText &= morceau
                        Else
                            currentText &= " " & morceau
                        End If
                    End If
                Next
                texteXml &= currentText
                increment += 1
                Continue For

            End If
            texteXml &= currentText
            increment += 1
        Next
        Return texteXml
    End Function

    ''' <summary>One recipe for the product with its formulation nutrients, coded as GalderexImport reads them.</summary>
    Public Function ExporterFichier(produitCompose As Produits.Model.ICompatibiliteProduit, cdc As EvremexCDC) As String
        ' A missing nutrient list is loaded from the repository and stored on the product itself.
        If IsNothing(produitCompose.ListeNutrimentsCompatible) Then
            produitCompose.ListeNutrimentsCompatible = NutrimentProduitRepository.GetListeElementsProduit(produitCompose.CodeProduit, produitCompose.CodeUser, produitCompose.CodeRegion).Cast(Of Produits.Model.ICompatibiliteNutriment).ToList
        End If
        ' cdc is dereferenced here, so it must not be Nothing.
        Dim recette As New Recette With {.Code = produitCompose.CodeProduit, .Lib_ = produitCompose.Nom, .Comment = cdc.Nom, .ValCaracts = New List(Of Val)}
        schema.Caracts = New List(Of Lib_)
        Dim listeParametres = NutrimentRepository.GetElementsFormulation()
        For Each nutriment In produitCompose.ListeNutrimentsCompatible
            Dim param = listeParametres.FirstOrDefault(Function(p) p.Code_nutriment = nutriment.CodeNutriment)
            ' Nutrients without a formulation parameter or code are skipped in both lists, so each
            ' ValCaract code matches a Caract code.
            If IsNothing(param) OrElse IsNothing(param.Code_formulation) Then Continue For
            schema.Caracts.Add(New Lib_ With {.Code = param.Code_formulation, .kki = nutriment.NomNutriment})
            ' A rounding result with no value is written as 0.
            recette.ValCaracts.Add(New Val With {.Code = param.Code_formulation, .kkj = ReglesDArrondiOptimisation.ArrondiValeurNutriment(nutriment.Valeur).GetValueOrDefault()})
        Next
        schema.Recettes = New List(Of Recette) From {recette}
        xs1.Serialize(sw1, schema)
        Return NettoyerXml(sw1)
    End Function
End Class
End Namespace
