' Produces the XML export of a ration in three steps. ExtraireRation gathers the Calcul, its
' Modele when one is referenced, and its reference products into a Schema. ExporterFichier stamps
' the format version and serializes the Schema, and SauvegarderRation writes the text to disk.
' Failures are logged, then surface as an empty string from ExporterFichier and as False from
' SauvegarderRation.
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization
Imports LansaTro.Produits.Database
Imports LansaTro.Produits.Repository
Imports LansaTro.Rations.Database
Imports LansaTro.Rations.Repository

Namespace Rations.Model.ExportXML

    ''' <summary>
    ''' Export d'une ration en fichier XML
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ExportXml

        ''' <summary>
        ''' Renvoie la version courante du fichier d'export
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function RenvoieVersion() As String
            ' ImportXml accepts a file only when the version it reads equals this exact string, so
            ' changing it requires a matching importer there.
            Return "1.0.0"
        End Function

        ''' <summary>
        ''' Exporte la ration en fichier XML
        ''' </summary>
        ''' <param name="chemin"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function SauvegarderRation(chemin As String, idRation As IdUser) As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim XmlData As String = ExporterFichier(idRation)
                ' An empty result is how ExporterFichier signals failure, so nothing is written
                ' and the target file is left untouched.
                If XmlData = "" Then
                    Return False
                End If
                ' Append is False, so an existing file at chemin is overwritten. WriteLine adds
                ' one trailing line break after the XML.
                Using writer As StreamWriter = New StreamWriter(chemin, False)
                    writer.WriteLine(XmlData)
                End Using
                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Retourne les données de la ration à sauvegarder sous forme de texte
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ExporterFichier(idRation As IdUser) As String
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Try
                Dim schemaRation As Schema = ExtraireRation(idRation)
                schemaRation.Version = RenvoieVersion()
                ' XmlSerializer walks the whole Schema graph, so the XmlElement names on entities
                ' such as QuantiteCalcul decide the element names in the output.
                Dim format As XmlSerializer = New XmlSerializer(GetType(Schema))
                Using texteXml As StringWriter = New StringWriter()
                    format.Serialize(texteXml, schemaRation)
                    Return texteXml.ToString()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Extrait la ration en mémoire
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function ExtraireRation(idRation As IdUser) As Schema
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim schemaRation As Schema = New Schema
            Dim calculRation As Calcul = New ExportCalcul().RenvoieRation(idRation)
            schemaRation.Calcul = calculRation

            ' The Modele is loaded only when Code_modele has a value; otherwise ModeleImpression
            ' stays as a new Schema leaves it.
            If Not IsNothing(calculRation.Code_modele) Then
                Dim exporteurModele As ExportModeleImpression = New ExportModeleImpression
                Dim modeleImpression As Modele = exporteurModele.RenvoieModeleImpression(calculRation.Code_modele.GetValueOrDefault(), idRation)
                schemaRation.ModeleImpression = modeleImpression
            End If

            Dim exporteurProduits As ExportProduits = New ExportProduits
            ' Reference products are chosen from the ProduitInfo list that ExportCalcul attached
            ' to the ration.
            Dim produitsReference As List(Of LansaTro.Produits.Database.Produit) = exporteurProduits.RenvoieProduitsReference(calculRation.ProduitInfo, idRation)
            schemaRation.Produits = produitsReference
            Return schemaRation
        End Function
    End Class
End Namespace
