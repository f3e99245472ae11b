' A calculation step with code etape8 that holds two tables of TableauComplementation rows, a list
' of NiveauCI levels with a current one, and a list of NiveauCIRobotCalcul entries. Each setter
' assigns only when IsEquals finds the new value different from the stored one. The three level
' properties then call OnPropertyChanged with their own name, while the two table setters make no
' such call. InitEtape resets the level members to new empty objects and leaves both tables as
' they are.
Imports LansaTro.Declarations

Public Class EtapeComplementation
    Inherits EtapeEnCoursViewModel

#Region "Variables"
  Private _tableauCI As List(Of TableauComplementation)
  Private _listeNiveauCI As List(Of NiveauCI)
  Private _niveauCIEnCours As NiveauCI
  Private _listeNiveauCINbJours As List(Of NiveauCIRobotCalcul)
  Private _tableauCINbJours As List(Of TableauComplementation)
#End Region

#Region "Propriétés"
  Public Overrides ReadOnly Property CodeEtape() As CodesEtapesCalcul
    Get
      Return CodesEtapesCalcul.etape8
    End Get
  End Property
  ''' <summary>
  ''' The constructor sits in the properties region and, like the other steps, forwards the
  ''' preceding step to ConstructEtape.
  ''' </summary>
  Public Sub New(etapePrecedent As EtapeEnCoursViewModel)
    ConstructEtape(etapePrecedent)
  End Sub

  Public Property TableauCI() As List(Of TableauComplementation)
    Get
      Return _tableauCI
    End Get
    Set(ByVal value As List(Of TableauComplementation))
      If Not IsEquals(_tableauCI, value) Then
        _tableauCI = value
      End If
    End Set
  End Property

  Public Property ListeNiveauCI() As List(Of NiveauCI)
    Get
      Return _listeNiveauCI
    End Get
    Set(ByVal value As List(Of NiveauCI))
      If Not IsEquals(_listeNiveauCI, value) Then
        _listeNiveauCI = value
        OnPropertyChanged("ListeNiveauCI")
      End If
    End Set
  End Property

  Public Property NiveauCIEnCours() As NiveauCI
    Get
      Return _niveauCIEnCours
    End Get
    Set(ByVal value As NiveauCI)
      If Not IsEquals(_niveauCIEnCours, value) Then
        _niveauCIEnCours = value
        OnPropertyChanged("NiveauCIEnCours")
      End If
    End Set
  End Property

  Public Property ListeNiveauCINbJours() As List(Of NiveauCIRobotCalcul)
    Get
      Return _listeNiveauCINbJours
    End Get
    Set(ByVal value As List(Of NiveauCIRobotCalcul))
      If Not IsEquals(_listeNiveauCINbJours, value) Then
        _listeNiveauCINbJours = value
        OnPropertyChanged("ListeNiveauCINbJours")
      End If
    End Set
  End Property

  Public Property TableauCINbJours() As List(Of TableauComplementation)
    Get
      Return _tableauCINbJours
    End Get
    Set(ByVal value As List(Of TableauComplementation))
      If Not IsEquals(_tableauCINbJours, value) Then
        _tableauCINbJours = value
      End If
    End Set
  End Property
#End Region

#Region "Méthodes"
  ''' <summary>
  ''' Each reset goes through its property setter, so it is subject to the IsEquals check and may
  ''' call OnPropertyChanged; TableauCI and TableauCINbJours keep whatever they held before.
  ''' </summary>
  Public Overrides Sub InitEtape()
    ListeNiveauCI = New List(Of NiveauCI)
    NiveauCIEnCours = New NiveauCI
    ListeNiveauCINbJours = New List(Of NiveauCIRobotCalcul)

  End Sub
#End Region

End Class
