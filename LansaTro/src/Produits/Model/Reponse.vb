Namespace Produits.Model
''' <summary>
''' #4426 enum pour la r?ponse du formulaire
''' </summary>
''' <remarks></remarks>
Public Enum Reponse
    ErreurNomVide
    ErreurCategorieVide
    ErreurEleveurVide
    ErreurNomPasUnique
    ErreurMSNull
    ErreurMSNeRespectPasDesBornes
    ErreurMarqueVide
    ErreurMiniIncorporationASaisir
    ''' <summary>
    ''' Values are implicit, so Ok is 8, not 0. An unset Reponse therefore reads as ErreurNomVide.
    ''' </summary>
    Ok
End Enum
End Namespace
