' Holds nine repository objects, one per data area, and exposes each through the matching
' IEvremexRepository property. All nine are built by field initializers when a RegionalRepository
' is constructed, in declaration order, before any constructor body runs. Callers reach every data
' area by reading these properties. No getter creates, replaces or resets anything.
Imports LansaTro.Evremex.Repository

Namespace Evremex.Repository

    ''' <summary>
    ''' Groups one repository per data area behind IEvremexRepository. Each is created once with
    ''' this object, and the same instance is returned on every read, so state kept in a
    ''' sub-repository lasts as long as this object.
    ''' </summary>
    Public Class RegionalRepository
        Implements IEvremexRepository


        ''' <summary>
        ''' These fields have no As clause, and Option Infer does not apply to fields, so each is
        ''' typed Object. Each property's Return therefore converts it to the interface at run time,
        ''' and a class not implementing that interface would fail on read, not at compile time.
        ''' </summary>
        Private _baseRepository = New BaseRegionalRepository
        Private _conditionnementRepository = New ConditionnementRegionalRepository
        Private _presentationRepository = New PresentationRegionalRepository
        Private _recetteRepository = New RecetteRegionalRepository
        Private _formuleRepository = New FormuleRegionalRepository
        Private _eleveurRepository = New EleveurRegionalRepository
        Private _volumeRepository = New VolumeRegionalRepository
        Private _nutrimentsRepository = New NutrimentsRegionalRepository
        Private _produitRepository = New ProduitRegionalRepository

        ''' <summary>
        ''' Returns the field unchanged, with no lazy creation or locking, so reads from several
        ''' threads see the same object.
        ''' </summary>
        Public ReadOnly Property BaseRepository As IBaseRepository Implements IEvremexRepository.BaseRepository
            Get
                Return _baseRepository
            End Get
        End Property

        Public ReadOnly Property ConditionnementRepository As IConditionnementRepository Implements IEvremexRepository.ConditionnementRepository
            Get
                Return _conditionnementRepository
            End Get
        End Property

        Public ReadOnly Property PresentationRepository As IPresentationRepository Implements IEvremexRepository.PresentationRepository
            Get
                Return _presentationRepository
            End Get
        End Property

        Public ReadOnly Property RecetteRepository As IRecetteRepository Implements IEvremexRepository.RecetteRepository
            Get
                Return _recetteRepository
            End Get
        End Property

        ''' <summary>
        ''' The Implements clause binds this getter to the interface member, so the property name
        ''' here could differ without breaking callers that use the interface.
        ''' </summary>
        Public ReadOnly Property FormuleRepository As iFormuleRepository Implements IEvremexRepository.FormuleRepository
            Get
                Return _formuleRepository
            End Get
        End Property

        Public ReadOnly Property EleveurRepository As IEleveurRepository Implements IEvremexRepository.EleveurRepository
            Get
                Return _eleveurRepository
            End Get
        End Property

        Public ReadOnly Property VolumeRepository As IVolumeRepository Implements IEvremexRepository.VolumeRepository
            Get
                Return _volumeRepository
            End Get
        End Property


        Public ReadOnly Property NutrimentsRepository As INutrimentsRepository Implements IEvremexRepository.NutrimentsRepository
            Get
                Return _nutrimentsRepository
            End Get
        End Property

        ''' <summary>
        ''' Adding a data area to IEvremexRepository needs both a new field above and a matching
        ''' property like this one.
        ''' </summary>
        Public ReadOnly Property ProduitRepository As IProduitRepository Implements IEvremexRepository.ProduitRepository
            Get
                Return _produitRepository
            End Get
        End Property

    End Class

End Namespace
