''' <summary>
''' A step with code etape1; the constructor forwards the preceding step to ConstructEtape, and the
''' class declares no other members.
''' </summary>
Public Class EtapeEleveur
    Inherits EtapeEnCoursViewModel
#Region "Propriétés"
    Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
        Get
            Return CodesEtapesCalcul.etape1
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
