' Base for XML imports where a subclass's ChargerXml must fill Schema before SauvegarderRation
' saves its products, optional print model and calculation for a breeder. The correspondences from
' the first two steps are passed on to the calculation save.
Imports LansaTro.Rations.Database
Imports System.IO
Imports LansaTro.Produits.Database

Namespace Rations.Model.ExportXML
Public MustInherit Class ImportXmlToutesVersions
    Public Property Schema As Schema
    Friend MustOverride Sub ChargerXml(ByVal nomFichier As String)

    Friend Function GenerateStreamFromString(ByVal s As String) As Stream
        Dim flux As New MemoryStream()
        Dim writer As New StreamWriter(flux)
        writer.Write(s)
        writer.Flush()
        ' Rewinds the stream so that a reader starts at the written text rather than at its end;
        ' disposing the writer would also close this stream.
        flux.Position = 0
        Return flux
    End Function

    Friend Overridable Function SauvegarderRation(idEleveur As IdUser) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Determination du nouvel id produit
        Dim listeProduits = Schema.Produits
        Dim import As New ImportProduits()
        ' This correspondence list feeds the calculation save below.
        Dim listCorrespondenceProduits As List(Of ImportCorrespondence) = import.ImporterProduits(listeProduits, idEleveur)

        'Import modele PDF
        Dim modelePdf = Schema.ModeleImpression
        ' Stays Nothing when the schema has no print model, and is passed on as Nothing.
        Dim correspondenceModele As ImportCorrespondence = Nothing
        If Not IsNothing(modelePdf) Then
            Dim importModele As New ImportModeleImpression()
            correspondenceModele = importModele.ImporterModele(modelePdf, idEleveur)
        End If

        'Construction de la ration
        Dim calculRation As Calcul = Schema.Calcul
        Dim importateurCalcul As New ImportCalcul()
        Dim r = importateurCalcul.Sauvegarder(idEleveur, calculRation, listCorrespondenceProduits, correspondenceModele)

        ' Success means only that Sauvegarder returned something other than Nothing.
        If IsNothing(r) Then Return False Else Return True
    End Function
End Class
End Namespace
