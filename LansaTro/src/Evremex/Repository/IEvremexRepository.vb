' Groups nine read-only repository properties behind a single object. A caller holding one
' IEvremexRepository reaches the Base, Conditionnement, Presentation, Recette, Formule, Eleveur,
' Volume, Nutriments and Produit repositories through it.
Namespace Evremex.Repository
Public Interface IEvremexRepository

    ReadOnly Property BaseRepository() As IBaseRepository
    ReadOnly Property ConditionnementRepository() As IConditionnementRepository
    ReadOnly Property PresentationRepository() As IPresentationRepository
    ReadOnly Property RecetteRepository() As IRecetteRepository
    ReadOnly Property FormuleRepository() As iFormuleRepository
    ReadOnly Property EleveurRepository() As IEleveurRepository
    ReadOnly Property VolumeRepository() As IVolumeRepository
    ReadOnly Property NutrimentsRepository() As INutrimentsRepository
    ReadOnly Property ProduitRepository() As IProduitRepository
End Interface
End Namespace
