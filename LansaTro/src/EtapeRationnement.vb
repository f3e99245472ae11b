''' <summary>
''' A calculation step with code etape85 that carries a list of TableauRationnement rows. The
''' constructor passes the preceding step to ConstructEtape. The TableauRationnement setter stores a
''' new list only when IsEquals reports that it differs, and it makes no OnPropertyChanged call.
''' </summary>
Public Class EtapeRationnement
  Inherits EtapeEnCoursViewModel

#Region "Variables"
  Private _tableauRationnement As List(Of TableauRationnement)
#End Region

#Region "Propriétés"
  Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
    Get
      Return CodesEtapesCalcul.etape85
    End Get
  End Property

  Public Property TableauRationnement() As List(Of TableauRationnement)
    Get
      Return _tableauRationnement
    End Get
    Set(ByVal value As List(Of TableauRationnement))
      If Not IsEquals(_tableauRationnement, value) Then
        _tableauRationnement = value
      End If
    End Set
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
