' Gathers nine repository objects behind IEvremexRepository so callers reach each data area
' through one object. Each repository is created once with its MondialRepository and kept in a
' private field, and the matching read-only property returns that field typed as its interface. No
' code here reassigns a field, so every read on the same object returns the same instance and
' whatever state it holds.
Namespace Evremex.Repository
Public Class MondialRepository
    Implements IEvremexRepository

    ''' <summary>
    ''' Field initializers run during construction, before any property can be read, so a getter
    ''' never sees an unset field.
    ''' </summary>
    Private _baseRepository As New BaseMondialRepository
    Private _conditionnementRepository As New ConditionnementMondialRepository
    Private _presentationRepository As New PresentationMondialRepository
    Private _recetteRepository As New RecetteMondialRepository
    Private _formuleRepository As New FormuleMondialRepository
    ''' <summary>
    ''' The Eleveur and Produit entries are built from National classes rather than Mondial ones;
    ''' callers see only the interface type.
    ''' </summary>
    Private _eleveurRepository As New EleveurNationalRepository
    Private _volumeRepository As New VolumeMondialRepository
    Private _nutrimentsRepository As New NutrimentsMondialRepository
    Private _produitRepository As New ProduitNationalRepository


    ReadOnly Property BaseRepository As IBaseRepository Implements IEvremexRepository.BaseRepository
        Get
            Return _baseRepository
        End Get
    End Property

    ReadOnly Property ConditionnementRepository As IConditionnementRepository Implements IEvremexRepository.ConditionnementRepository
        Get
            Return _conditionnementRepository
        End Get
    End Property

    ReadOnly Property PresentationRepository As IPresentationRepository Implements IEvremexRepository.PresentationRepository
        Get
            Return _presentationRepository
        End Get
    End Property

    ReadOnly Property RecetteRepository As IRecetteRepository Implements IEvremexRepository.RecetteRepository
        Get
            Return _recetteRepository
        End Get
    End Property

    ReadOnly Property FormuleRepository As iFormuleRepository Implements IEvremexRepository.FormuleRepository
        Get
            Return _formuleRepository
        End Get
    End Property

    ReadOnly Property EleveurRepository As IEleveurRepository Implements IEvremexRepository.EleveurRepository
        Get
            Return _eleveurRepository
        End Get
    End Property

    ReadOnly Property VolumeRepository As IVolumeRepository Implements IEvremexRepository.VolumeRepository
        Get
            Return _volumeRepository
        End Get
    End Property

    ReadOnly Property NutrimentsRepository As INutrimentsRepository Implements IEvremexRepository.NutrimentsRepository
        Get
            Return _nutrimentsRepository
        End Get
    End Property

    ReadOnly Property ProduitRepository As IProduitRepository Implements IEvremexRepository.ProduitRepository
        Get
            Return _produitRepository
        End Get
    End Property
End Class
End Namespace
