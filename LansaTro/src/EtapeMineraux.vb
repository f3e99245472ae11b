''' <summary>
''' A step with code etape6, built from the preceding step through ConstructEtape, that declares no
''' state or behavior of its own.
''' </summary>
Public Class EtapeMineraux
  Inherits EtapeEnCoursViewModel
#Region "Propriétés"
  Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
    Get
      Return CodesEtapesCalcul.etape6
    End Get
  End Property
#End Region

#Region "Constructeurs"
  Public Sub New(etapePrecedent As EtapeEnCoursViewModel)
    ConstructEtape(etapePrecedent)
  End Sub
#End Region

#Region "Méthodes"
#End Region
  End Class
