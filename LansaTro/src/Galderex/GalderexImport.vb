Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Namespace Galderex
Public Class GalderexImport
    ''' <summary>
    ''' Fonction permettant de charger le fichier depuis le disque dur et de l'importer dans le logiciel
    ''' </summary>
    ''' <param name="nomFichier">Chemin complet du fichier à charger</param>
    ''' <returns>Interface pour la création des produits provenant d'galderex </returns>
    Public Function Importer(nomFichier As String) As GalderexSchema
        ' Reads the whole file and deserializes it into an GalderexSchema. A missing file or
        ' malformed XML throws to the caller.
        Dim input As String = nomFichier

        Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(GalderexSchema))

        ' Encoding named in the XML declaration (or its byte order mark), UTF-8 when absent
        Dim enc As System.Text.Encoding
        Using fs As New FileStream(input, FileMode.Open, FileAccess.Read)
            Using probe As New XmlTextReader(fs)
                probe.DtdProcessing = DtdProcessing.Ignore
                probe.XmlResolver = Nothing
                probe.MoveToContent()
                enc = probe.Encoding
            End Using
        End Using

        'récupération du fichier
        Using reader As New StreamReader(input, enc, True)
            Dim str As String = reader.ReadToEnd()
            ' Non-breaking spaces (U+00A0) become ordinary spaces before parsing.
            str = str.Replace(ChrW(160), " ")

            Using rd As TextReader = New StringReader(str)

                ' DTDs are ignored and no external resource is resolved while reading.
                Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
                Using xr As XmlReader = XmlReader.Create(rd, settings)
                    Dim locData As GalderexSchema = CType(mySerializer.Deserialize(xr), GalderexSchema)
                    Return locData
                End Using

            End Using

        End Using

    End Function

    Private Function GenerateStreamFromString(s As String) As Stream
        Dim stream = New MemoryStream()
        Dim writer = New StreamWriter(stream)
        writer.Write(s)
        writer.Flush()
        ' Position is reset to 0 so the XML reader starts at the beginning of the written text.
        stream.Position = 0
        Return stream
    End Function

End Class
End Namespace
