Imports System.Reflection
Imports LansaTro.Rations.Database
Imports LansaTro.Rations.Repository

Namespace Rations.Model.ExportXML

    ''' <summary>
    ''' Méthodes d'export des modèles d'impression
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ExportModeleImpression

        ''' <summary>
        ''' Renvoie le modèle d'impression dont le code est passé en paramètre
        ''' </summary>
        ''' <param name="codeModele"></param>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function RenvoieModeleImpression(ByVal codeModele As Integer, idRation As IdUser) As Modele
            ' Looks up a template by code. The template key reuses the ration's user and region
            ' with the template code.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim modeleRepository As ModeleImpressionRepository = New ModeleImpressionRepository
            Dim idModele As IdUser = New IdUser(codeModele, idRation.CodeUser, idRation.CodeRegion)
            Dim modeleImpression As Modele = modeleRepository.GetModeleByID(idModele)
            ' The three child lists are read with the same key as the template, then attached to
            ' it before it is returned.
            modeleImpression.Caracteristiques = RenvoieCaracteristiques(idModele)
            modeleImpression.Productions = RenvoieProductions(idModele)
            modeleImpression.Boutons = RenvoieBoutons(idModele)
            Return modeleImpression
        End Function

        ''' <summary>
        ''' Renvoie le modèle d'impression dont le nom est passé en paramètre
        ''' </summary>
        ''' <param name="nom"></param>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function RenvoieModeleImpression(ByVal nom As String, idRation As IdUser) As Modele
            ' Looks up a template by name, within the ration's user and region.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim modeleRepository As ModeleImpressionRepository = New ModeleImpressionRepository
            ' Code 0 is passed with user and region. The name given to GetModeleByNom selects the
            ' template.
            Dim idModele As IdUser = New IdUser(0, idRation.CodeUser, idRation.CodeRegion)
            Dim modeleImpression As Modele = modeleRepository.GetModeleByNom(idModele, nom)
            ' When no template has this name, Nothing is returned and no child lists are read.
            If Not IsNothing(modeleImpression) Then
                ' Child lists must be read with the code found, not the 0 used for the lookup, or
                ' they would not belong to this template.
                idModele = New IdUser(modeleImpression.Code_modele, idRation.CodeUser, idRation.CodeRegion)
                modeleImpression.Caracteristiques = RenvoieCaracteristiques(idModele)
                modeleImpression.Productions = RenvoieProductions(idModele)
                modeleImpression.Boutons = RenvoieBoutons(idModele)
            End If
            Return modeleImpression
        End Function

        ''' <summary>
        ''' Renvoie les boutons du modèle
        ''' </summary>
        ''' <param name="idModele"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RenvoieBoutons(idModele As IdUser) As List(Of ModeleBouton)
            ' A new repository is created per call, so loading one template makes four repository
            ' reads.
            Dim modeleRepository As ModeleImpressionRepository = New ModeleImpressionRepository
            Return modeleRepository.GetBoutons(idModele)
        End Function

        ''' <summary>
        ''' Renvoie les productions du modèle
        ''' </summary>
        ''' <param name="idModele"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RenvoieProductions(idModele As IdUser) As List(Of ModeleProduction)
            Dim modeleRepository As ModeleImpressionRepository = New ModeleImpressionRepository
            Return modeleRepository.GetProductions(idModele)
        End Function

        ''' <summary>
        ''' Renvoie les caractéristiques des boutons du modèle
        ''' </summary>
        ''' <param name="idModele"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RenvoieCaracteristiques(idModele As IdUser) As List(Of CaracteristiqueModeleBouton)
            Dim modeleRepository As ModeleImpressionRepository = New ModeleImpressionRepository
            Return modeleRepository.GetCaracteristiques(idModele)
        End Function

    End Class
End Namespace
