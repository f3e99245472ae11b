Imports LansaTro.Evremex.DAO

Namespace Produits.Model
''' <summary>
''' Implementations hold a product's codes, name, owner and region, the nutrients compatible with
''' it, and the Evremex recipe settings in use.
''' </summary>
Public Interface ICompatibiliteProduit

    Property CodeProduit As Integer
    Property Nom As String
    Property CodeUser As Integer
    Property CodeRegion As Integer
    Property Id As Id
    Property Code_formulation As String
    Property Conseil_incorporation As String
    Property ListeNutrimentsCompatible As System.Collections.Generic.List(Of ICompatibiliteNutriment)
    ''' <summary>
    ''' EvremexRecetteParametres is resolved through the Evremex.DAO import at the top of the file.
    ''' </summary>
    Property EvremexEnCours As EvremexRecetteParametres
    ''' <summary>
    ''' CodeRecette is nullable, unlike CodeProduit, so readers must handle Nothing.
    ''' </summary>
    Property CodeRecette As Integer?
End Interface
End Namespace
