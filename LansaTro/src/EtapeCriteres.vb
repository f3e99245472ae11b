''' <summary>
''' A step that reports etape2 as its code and is built from the preceding step through
''' ConstructEtape, with no further state.
''' </summary>
Public Class EtapeCriteres
  Inherits EtapeEnCoursViewModel

#Region "Propriétés"
  Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
    Get
      Return CodesEtapesCalcul.etape2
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
