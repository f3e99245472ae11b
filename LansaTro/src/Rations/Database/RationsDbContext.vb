' Groups the ration-calculation tables into one context derived from DbContext. It has a public
' LINQ to SQL Table(Of T) field for each of 17 mapped entity types, from Calcul through
' QuantiteCalcul. The class holds no logic and does not assign these fields itself.
Imports System.Data.Linq
Imports LansaTro.Produits.Database
Imports LansaTro.Rations.Database

Namespace Rations.Database
    Public Class RationsDbContext
        Inherits DbContext

        Public Calcul As Table(Of Calcul)
        Public CalculActionCalcul As Table(Of CalculActionCalcul)
        Public CalculApportBesoin As Table(Of CalculApportBesoin)
        Public CalculCritere As Table(Of CalculCritere)
        Public CalculCritereEconomique As Table(Of CalculCritereEconomique)
        Public CalculCritereElevage As Table(Of CalculCritereElevage)
        Public CalculLigneIndicateurEconomique As Table(Of CalculLigneIndicateurEconomique)
        Public CalculPeriodeEngraissement As Table(Of CalculPeriodeEngraissement)
        Public CommentaireCalcul As Table(Of CommentaireCalcul)
        Public EffetEnvironnementCalcul As Table(Of EffetEnvironnementCalcul)
        Public IndicateurCalcul As Table(Of IndicateurCalcul)
        Public NiveauCIRobotCalcul As Table(Of NiveauCIRobotCalcul)
        Public NutrimentCalcul As Table(Of NutrimentCalcul)
        Public NutrimentProduitCalcul As Table(Of NutrimentProduitCalcul)
        Public ProduitCalcul As Table(Of ProduitCalcul)
        Public ProduitCalculInfo As Table(Of ProduitCalculInfo)
        ''' <summary>
        ''' Typed access to QUANTITE_CALCUL rows, whose identity is the four-column key declared on
        ''' QuantiteCalcul.
        ''' </summary>
        Public QuantiteCalcul As Table(Of QuantiteCalcul)

    End Class
End Namespace
