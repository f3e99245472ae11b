' Assembles a complete ration for export. RenvoieRation loads the Calcul row by its IdUser key,
' then attaches each child collection through a dedicated method. Each of those methods opens a
' new RationRepository and returns the repository's result unchanged. Every loader is Overridable,
' so a subclass can replace one part of the load without touching the others. The rations that
' Code_calcul_prec and Code_calcul_fin point at are loaded by calling RenvoieRation again with the
' same user and region. They arrive fully populated as nested Calcul objects, and
' ExportXml.ExtraireRation places the result in the exported Schema.
Imports System.Reflection
Imports LansaTro.Rations.Database
Imports LansaTro.Rations.Repository

Namespace Rations.Model.ExportXML

    ''' <summary>
    ''' Holds no state: every method builds what it needs from its IdUser argument, so one instance
    ''' can serve any number of rations.
    ''' </summary>
    Public Class ExportCalcul

        ''' <summary>
        ''' Renvoie une ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieRation(idRation As IdUser) As Rations.Database.Calcul
            ' This logging call runs again for each linked ration loaded further down.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim ration As RationRepository = New RationRepository
            Dim calculRation As Calcul = ration.GetCalculByID(idRation)
            ' An unknown id returns Nothing before any child query is made. For a linked ration,
            ' this leaves RationAlternative or RationFinEngraissement set to Nothing.
            If IsNothing(calculRation) Then
                Return Nothing
            End If
            ' The sixteen child loads all use the same idRation, and none reads what another has
            ' set, so their order can change freely. Whatever each repository call returns,
            ' Nothing included, is stored as is.
            calculRation.Criteres = RenvoieCriteres(idRation)
            calculRation.CriteresEconomiques = RenvoieCriteresEconomiques(idRation)
            calculRation.CriteresElevage = RenvoieCriteresElevage(idRation)
            calculRation.ActionsCalcul = RenvoieActionsCalcul(idRation)
            calculRation.ApportBesoin = RenvoieApportBesoin(idRation)
            calculRation.Indicateur = RenvoieIndicateur(idRation)
            calculRation.IndicateurEconomique = RenvoieIndicateurEconomique(idRation)
            calculRation.EffetEnvironnement = RenvoieEffetEnvironnement(idRation)
            calculRation.NiveauCI = RenvoieNiveauCI(idRation)
            calculRation.ProduitCalcul = RenvoieProduits(idRation)
            calculRation.ProduitInfo = RenvoieInfoProduits(idRation)
            calculRation.PeriodeEngraissement = RenvoiePeriodeEngraissement(idRation)
            calculRation.Commentaire = RenvoieCommentaire(idRation)
            calculRation.NutrimentCalcul = RenvoieNutrimentCalcul(idRation)
            calculRation.NutrimentProduitCalcul = RenvoieNutrimentProduit(idRation)
            calculRation.QuantiteCalcul = RenvoieQuantiteCalcul(idRation)
            ' Code_calcul_prec is nullable, and the check above rules out Nothing, so
            ' GetValueOrDefault never falls back to 0 here. The linked ration keeps the caller's
            ' CodeUser and CodeRegion, so a link resolves only within the same user and region.
            ' Example: ration 15 with Code_calcul_prec 12 loads ration 12 in full, including its
            ' own links.
            If Not IsNothing(calculRation.Code_calcul_prec) Then
                Dim rationAlternative As Calcul = RenvoieRation(New IdUser(calculRation.Code_calcul_prec.GetValueOrDefault(), idRation.CodeUser, idRation.CodeRegion))
                calculRation.RationAlternative = rationAlternative
            End If
            ' Same pattern as above for Code_calcul_fin, with the result stored in
            ' RationFinEngraissement. Both links can be set on one ration, giving two separate
            ' recursive loads.
            If Not IsNothing(calculRation.Code_calcul_fin) Then
                Dim rationAlternative As Calcul = RenvoieRation(New IdUser(calculRation.Code_calcul_fin.GetValueOrDefault(), idRation.CodeUser, idRation.CodeRegion))
                calculRation.RationFinEngraissement = rationAlternative
            End If
            ' The returned Calcul already carries its children and linked rations, so the caller
            ' needs no further repository calls for them.
            Return calculRation
        End Function

        ''' <summary>
        ''' Renvoie les critères de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieCriteres(idRation As IdUser) As List(Of Database.CalculCritere)
            ' Each loader opens its own RationRepository. A full RenvoieRation therefore creates
            ' seventeen repository instances per ration, repeated for every linked ration.
            Dim ration As RationRepository = New RationRepository
            Dim criteres As List(Of Database.CalculCritere) = ration.GetCriteres(idRation)
            Return criteres
        End Function

        ''' <summary>
        ''' Renvoie les critères élevage de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieCriteresElevage(idRation As IdUser) As List(Of Database.CalculCritereElevage)
            Dim ration As RationRepository = New RationRepository
            Dim criteresElevage As List(Of Database.CalculCritereElevage) = ration.GetCriteresElevage(idRation)
            Return criteresElevage
        End Function

        ''' <summary>
        ''' Renvoie les critères économique de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieCriteresEconomiques(idRation As IdUser) As List(Of Database.CalculCritereEconomique)
            ' The economic criteria come from a query separate from the general and
            ' CalculCritereElevage criteria, and are stored in their own list.
            Dim ration As RationRepository = New RationRepository
            Dim criteresEconomique As List(Of Database.CalculCritereEconomique) = ration.GetCriteresEconomiques(idRation)
            Return criteresEconomique
        End Function

        ''' <summary>
        ''' Renvoie les actions sur calcul
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieActionsCalcul(idRation As IdUser) As List(Of CalculActionCalcul)
            Dim ration As RationRepository = New RationRepository
            Dim actionsCalcul As List(Of CalculActionCalcul) = ration.GetActionsCalcul(idRation)
            Return actionsCalcul
        End Function

        ''' <summary>
        ''' Renvoie les apports/besoins de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieApportBesoin(idRation As IdUser) As List(Of CalculApportBesoin)
            Dim ration As RationRepository = New RationRepository
            Dim apportsBesoin As List(Of CalculApportBesoin) = ration.GetApportsBesoins(idRation)
            Return apportsBesoin
        End Function

        ''' <summary>
        ''' Renvoie les indicateurs de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieIndicateur(idRation As IdUser) As List(Of IndicateurCalcul)
            Dim ration As RationRepository = New RationRepository
            Dim indicateurs As List(Of IndicateurCalcul) = ration.GetIndicateur(idRation)
            Return indicateurs
        End Function

        ''' <summary>
        ''' Renvoie les indicateurs economiques de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieIndicateurEconomique(idRation As IdUser) As List(Of CalculLigneIndicateurEconomique)
            Dim ration As RationRepository = New RationRepository
            Dim indicateurs As List(Of CalculLigneIndicateurEconomique) = ration.GetIndicateurEconomique(idRation)
            Return indicateurs
        End Function

        ''' <summary>
        ''' Renvoie les effets environnement d'une ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieEffetEnvironnement(idRation As IdUser) As EffetEnvironnementCalcul
            ' Unlike the other loaders, this returns a single EffetEnvironnementCalcul, not a
            ' list. RenvoieRation stores it in EffetEnvironnement exactly as returned.
            Dim ration As RationRepository = New RationRepository
            Dim effetEnvironnement As EffetEnvironnementCalcul = ration.GetEffetEnvironnement(idRation)
            Return effetEnvironnement
        End Function

        ''' <summary>
        ''' Renvoie les niveaux CI
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieNiveauCI(idRation As IdUser) As List(Of NiveauCIRobotCalcul)
            Dim ration As RationRepository = New RationRepository
            Dim niveauIC As List(Of NiveauCIRobotCalcul) = ration.GetNiveauCI(idRation)
            Return niveauIC
        End Function

        ''' <summary>
        ''' Renvoie la liste des produits de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieProduits(idRation As IdUser) As List(Of ProduitCalcul)
            Dim ration As RationRepository = New RationRepository
            Dim produitsCalcul As List(Of ProduitCalcul) = ration.GetListeProduits(idRation)
            Return produitsCalcul
        End Function

        ''' <summary>
        ''' Renvoie les informations produits de la ration
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieInfoProduits(idRation As IdUser) As List(Of ProduitCalculInfo)
            ' ExportXml.ExtraireRation passes this ProduitCalculInfo list to
            ' ExportProduits.RenvoieProduitsReference to choose which reference products go into
            ' the export.
            Dim ration As RationRepository = New RationRepository
            Dim infosProduits As List(Of ProduitCalculInfo) = ration.GetListeInfoProduits(idRation)
            Return infosProduits
        End Function

        ''' <summary>
        ''' Renvoie les périodes d'engraissement
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoiePeriodeEngraissement(idRation As IdUser) As List(Of CalculPeriodeEngraissement)
            ' The periods are kept in the order the repository gives; no sorting is applied here.
            Dim ration As RationRepository = New RationRepository
            Dim periodeEngraissement As List(Of CalculPeriodeEngraissement) = ration.GetPeriodeEngraissement(idRation)
            Return periodeEngraissement
        End Function

        ''' <summary>
        ''' Renvoie les commentaires
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieCommentaire(idRation As IdUser) As List(Of CommentaireCalcul)
            Dim ration As RationRepository = New RationRepository
            Dim commentaire As List(Of CommentaireCalcul) = ration.GetCommentaire(idRation)
            Return commentaire
        End Function

        ''' <summary>
        ''' Renvoie les nutriments de calcul
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieNutrimentCalcul(idRation As IdUser) As List(Of NutrimentCalcul)
            ' NutrimentCalcul and NutrimentProduitCalcul are fetched by separate queries, and the
            ' export carries both lists side by side without relating them here.
            Dim ration As RationRepository = New RationRepository
            Dim nutriments As List(Of NutrimentCalcul) = ration.GetNutrimentCalcul(idRation)
            Return nutriments
        End Function

        ''' <summary>
        ''' Renvoie les nutriments produits
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieNutrimentProduit(idRation As IdUser) As List(Of NutrimentProduitCalcul)
            Dim ration As RationRepository = New RationRepository
            Dim nutrimentsProduits As List(Of NutrimentProduitCalcul) = ration.GetNutrimentProduit(idRation)
            Return nutrimentsProduits
        End Function

        ''' <summary>
        ''' Renvoie les quantités 
        ''' </summary>
        ''' <param name="idRation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable Function RenvoieQuantiteCalcul(idRation As IdUser) As List(Of QuantiteCalcul)
            ' These rows are QuantiteCalcul entities, whose XmlElement attributes set their
            ' element names once the Schema is serialized.
            Dim ration As RationRepository = New RationRepository
            Dim quantiteCalculs As List(Of QuantiteCalcul) = ration.GetQuantiteCalcul(idRation)
            Return quantiteCalculs
        End Function
    End Class
End Namespace
