''' <summary>
''' The criteria of a ration: the production, economic and husbandry criteria lines of the
''' calculation (CALCUL_CRITERE...) and the values read from them.
''' </summary>
Public Class CriteresViewModel
    Implements ICloneable

    ''' <summary>Raised when the reference gain (GMQRef) changes.</summary>
    Public Event GMQRefChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Public Property ListeCalculCritere As New List(Of CalculCritere)
    Public Property ListeCalculCritereEconomique As New List(Of CalculCritereEconomique)
    Public Property ListeCalculCritereElevage As New List(Of CalculCritereElevage)
    Public Property criteresProduction As New CriteresProduction
    Public Property criteresEconomiques As New CriteresEconomiques
    Public Property criteresElevage As New CriteresElevage
    Public Property Code_production As Integer
    Public Property PremierePhase As Boolean

    Private _gmqRef As Nullable(Of Single)
    Public Property GMQRef As Nullable(Of Single)
        Get
            Return _gmqRef
        End Get
        Set(value As Nullable(Of Single))
            If Not Nullable.Equals(_gmqRef, value) Then
                _gmqRef = value
                RaiseEvent GMQRefChanged(Me, New RoutedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the production criteria from the calculation's lines. The fattening periods are
    ''' passed along by the callers; nothing here reads them.
    ''' </summary>
    Public Sub InitCriteres(periodes As PeriodeEngraissementViewModel)
        Me.criteresProduction.source = Me.ListeCalculCritere
        Me.criteresProduction.InitCriteres()
    End Sub

    ''' <summary>Reads the economic criteria from the calculation's lines.</summary>
    Public Sub CalculCritereEconomique()
        Me.criteresEconomiques.source = Me.ListeCalculCritereEconomique
        Me.criteresEconomiques.InitCriteresEconomiques()
    End Sub

    ''' <summary>Reads the husbandry criteria from the calculation's lines.</summary>
    Public Sub CalculCritereElevage()
        Me.criteresElevage.source = Me.ListeCalculCritereElevage
        Me.criteresElevage.InitCriteresElevage()
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie = DirectCast(Me.MemberwiseClone(), CriteresViewModel)
        copie.ListeCalculCritere = FunctionsApplication.CloneListe(Of CalculCritere)(Me.ListeCalculCritere)
        copie.ListeCalculCritereEconomique = FunctionsApplication.CloneListe(Of CalculCritereEconomique)(Me.ListeCalculCritereEconomique)
        copie.ListeCalculCritereElevage = FunctionsApplication.CloneListe(Of CalculCritereElevage)(Me.ListeCalculCritereElevage)
        copie.criteresProduction = CType(Me.criteresProduction.Clone(), CriteresProduction)
        Return copie
    End Function
    Public Property Code_eleveur As Integer
    Public Property Code_niveau As Integer?
    Public Property Code_race As Integer?
    Public Property Code_type_ration As Integer?
    Public Property Code_phase As Integer
    Public Property Code_calcul As Integer
    ''' <summary>Set when the step 2 criteria were changed.</summary>
    Public Property Etape2Change As Boolean
    Public Property ListeGMQ As List(Of Integer)
End Class
