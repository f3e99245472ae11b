''' <summary>
''' A step identified by CodesEtapesCalcul.etape45 and built from the preceding step through
''' ConstructEtape; it defines no fields or methods beyond that code.
''' </summary>
Public Class EtapeCommunValidation
    Inherits EtapeEnCoursViewModel

#Region "Propriétés"
    Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
        Get
            Return CodesEtapesCalcul.etape45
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
