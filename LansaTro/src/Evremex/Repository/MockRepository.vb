Namespace Evremex.Repository

    ''' <summary>
    ''' Serves every IEvremexRepository member from fixed in-memory data. Code written against
    ''' the interface, such as MineralRationHelper, can then run without a database.
    ''' </summary>
    Public Class MockRepository
        Implements IEvremexRepository

        ''' <summary>
        ''' Each sub-repository is created once with this instance, and its property returns that
        ''' same object on every read.
        ''' </summary>
        Private _baseRepository As BaseMockRepository = New BaseMockRepository
        ''' <summary>
        ''' The remaining fields follow the same pattern. They are initialised when the object is
        ''' built, so no property here returns Nothing.
        ''' </summary>
        Private _conditionnementRepository As ConditionnementMockRepository = New ConditionnementMockRepository
        Private _presentationRepository As PresentationMockRepository = New PresentationMockRepository
        Private _technicienRepository As TechnicienMockRepository = New TechnicienMockRepository
        Private _formuleRepository As FormuleMockRepository = New FormuleMockRepository
        Private _eleveurRepository As EleveurMockRepository = New EleveurMockRepository
        Private _volumeRepository As VolumeMockRepository = New VolumeMockRepository
        Private _nutrimentsRepository As NutrimentsMockRepository = New NutrimentsMockRepository

        ''' <summary>
        ''' Every member of ProduitMockRepository raises NotImplementedException, so code that goes
        ''' through this property gets that exception rather than empty data.
        ''' </summary>
        Private _produitRepository As ProduitMockRepository = New ProduitMockRepository

        ''' <summary>
        ''' Each property is ReadOnly and typed as the interface, so callers see only the interface
        ''' members of the mock behind it.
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

        ''' <summary>
        ''' The recipe repository is served by the field named for technicien. The names differ, so
        ''' look here when tracing RecetteRepository.
        ''' </summary>
        Public ReadOnly Property RecetteRepository As IRecetteRepository Implements IEvremexRepository.RecetteRepository
            Get
                Return _technicienRepository
            End Get
        End Property

        ''' <summary>
        ''' Callers share one FormuleMockRepository. It keeps no fields, so sharing it carries no
        ''' state from one caller to the next.
        ''' </summary>
        Public ReadOnly Property FormuleRepository As iFormuleRepository Implements IEvremexRepository.FormuleRepository
            Get
                Return _formuleRepository
            End Get
        End Property

        ''' <summary>
        ''' Through EleveurRepository, GetNBAnimaux answers 10 and SetNBAnimaux changes nothing, so
        ''' herd sizes seen through this mock stay fixed.
        ''' </summary>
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

        ''' <summary>
        ''' Every nutrient call made through this property raises NotImplementedException.
        ''' </summary>
        Public ReadOnly Property NutrimentsRepository As INutrimentsRepository Implements IEvremexRepository.NutrimentsRepository
            Get
                Return _nutrimentsRepository
            End Get
        End Property

        Public ReadOnly Property ProduitRepository As IProduitRepository Implements IEvremexRepository.ProduitRepository
            Get
                Return _produitRepository
            End Get
        End Property

    End Class
End Namespace
