Imports System.IO
Imports System.Text
Imports LansaTro.Galderex
Imports Xunit

Namespace Tests
    ''' <summary>A Galderex recipe file read in the encoding its XML declaration names.</summary>
    Public Class GalderexImportTests

        <Fact>
        Public Sub UnFichierLatin1GardeSesAccents()
            ' The temporary file is deleted in Finally, so it goes even when the assertion fails.
            Dim fichier As String = Path.GetTempFileName()
            Try
                ' In Latin-1 the é is a single byte that is invalid as UTF-8 here, so the
                ' assertion passes only if the importer decodes with the encoding named in the
                ' declaration.
                File.WriteAllText(fichier, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" &
                    "<Export-Recettes><Recettes><Recette><Code>R1</Code><Lib>Vache allaitée</Lib></Recette></Recettes></Export-Recettes>",
                    Encoding.GetEncoding("ISO-8859-1"))
                ' Single also fails unless exactly one recipe is read.
                Assert.Equal("Vache allaitée", New GalderexImport().Importer(fichier).Recettes.Single().Lib_)
            Finally
                File.Delete(fichier)
            End Try
        End Sub
    End Class
End Namespace
