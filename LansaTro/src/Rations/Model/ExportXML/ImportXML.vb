' Imports a ration file in three steps. The version is read from the raw text before any parsing.
' The matching ImportXmlToutesVersions subclass then loads the file into a Schema and saves the
' ration for the given IdUser. Only version 1.0.0 is recognised; any other value, or an unreadable
' version, returns False without loading.
Imports System.IO
Imports System.Reflection

Namespace Rations.Model.ExportXML

    ' Retourne la version du fichier
    ' Crée un objet en fonction du numéro de version

    Public Class ImportXml

        ''' <summary>
        ''' Import du Xml
        ''' </summary>
        ''' <param name="nomFichier"></param>
        ''' <param name="idEleveur"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Importer(ByVal nomFichier As String, ByVal idEleveur As IdUser) As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim version As String = RenvoieNumeroVersion(nomFichier)
            If version = "" Then
                Return False
            End If
            Dim importeur As ImportXmlToutesVersions
            If version = "1.0.0" Then
                importeur = New ImportXmlVersion1_0_0()
            Else
                Return False
            End If
            importeur.ChargerXml(nomFichier)
            ' The Schema is checked after ChargerXml, and the ration is saved only when it is set.
            If Not IsNothing(importeur.Schema) Then
                Return importeur.SauvegarderRation(idEleveur)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Renvoie la version du fichier xml à importer
        ''' </summary>
        ''' <remarks></remarks>
        Private Function RenvoieNumeroVersion(nomFichier As String) As String
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Using myCMDReader As New StreamReader(nomFichier)
                    While Not myCMDReader.EndOfStream
                        Dim ligne As String = myCMDReader.ReadLine()
                        ' Example: a line containing Export-Rations and Version="1.0.0" followed
                        ' by a space. Here test starts with 1.0.0" and Left cuts it at that space.
                        ' Replace then strips the closing quote, leaving 1.0.0.
                        If ligne.Contains("Export-Rations") AndAlso ligne.Contains("Version") Then
                            Dim versionBegin As String = "Version="""
                            Dim beginPos As Integer = ligne.IndexOf(versionBegin)
                            Dim test As String = Right(ligne, ligne.Length - beginPos - versionBegin.Length)
                            Dim endPos As Integer = test.IndexOf(" ")
                            Return Replace(Left(test, endPos), """", "")
                        End If
                    End While
                    Return ""
                End Using
            Catch ex As Exception
                ' Read errors, such as an unreadable path, are logged and give an empty version,
                ' which Importer treats as failure.
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return ""
            End Try

        End Function

    End Class
End Namespace
