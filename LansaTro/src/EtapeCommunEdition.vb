''' <summary>
''' A calculation step whose CodeEtape is etape4; its constructor hands the preceding step to
''' ConstructEtape, and it adds nothing else.
''' </summary>
Public Class EtapeCommunEdition
    Inherits EtapeEnCoursViewModel

#Region "Propriétés"
    Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
        Get
            Return CodesEtapesCalcul.etape4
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
