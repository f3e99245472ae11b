''' <summary>
''' A step whose CodeEtape returns etape5; it is constructed from the preceding step by
''' ConstructEtape and holds no data of its own.
''' </summary>
Public Class EtapeEquilibreEdition
  Inherits EtapeEnCoursViewModel

#Region "Propriétés"
  Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
    Get
      Return CodesEtapesCalcul.etape5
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
