Imports System.Xml.Serialization
Imports System.IO


Namespace Galderex
Public Class GalderexExport

    Private schema As GalderexSchema = New GalderexSchema()
    Private sw1 = New StringWriter
    Private xs1 As XmlSerializer = New XmlSerializer(GetType(GalderexSchema))

    ''' <summary>
    ''' Rebuilds the serialized text. The first line becomes a fixed comment, namespace attributes
    ''' are removed from the second line, and the remaining lines are appended unchanged.
    ''' </summary>
    Private Function NettoyerXml(textWriter As StringWriter) As String
        Dim texteXml = textWriter.ToString()

        ' Splitting on carriage return leaves each line feed at the start of the next piece, so
        ' joining without separators keeps the line breaks.
        Dim listText As List(Of String) = texteXml.Split(Chr(13)).ToList()
        Dim increment As Integer = 0
        For Each currentText As String In listText

            If increment = 0 Then
                texteXml = "<!-- GALDEREX 3 - © GALDEREX-FORMULATION -->"
                increment += 1
                Continue For
            End If


            If increment = 1 Then
                Dim listToto As List(Of String) = currentText.Split(" ").ToList()
                currentText = ""
                For Each toto In listToto

                    ' Any space-separated token containing "xmlns" is dropped, e.g.
                    ' xmlns:xsi="..." attributes.
                    If Not toto.Contains("xmlns") Then
                        If currentText = "" Then
                            currentText &= toto
                        Else
                            currentText &= " " & toto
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

End Class
End Namespace
