''' <summary>
''' National variant of the shared CDC management view model: it enables HorsRation when the
''' module's hors ration optimisation setting is active, builds a CDCNationalModel and supplies
''' national titles, keeping raw materials hidden.
''' </summary>
Public Class CDCNationalViewModel
    Inherits CDCCommunViewModel

    Public Sub New()
        MyBase.New()

        If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationHorsRationActive() Then
            HorsRation = True
        End If

        ' Created after HorsRation is decided, so the model's copy matches, and before Init, which
        ' loads the list through it.
        Me.model = New CDCNationalModel()
        Me.model.HorsRation = HorsRation

        Init()
    End Sub

    Public Overrides ReadOnly Property Entete As String
        Get
            Select Case EcranEnCours
                Case EtatEcran.AJOUT
                    Return Traduire("Ajout CDC national")
                Case EtatEcran.MODIFICATION
                    Return Traduire("Modification CDC national")
                Case EtatEcran.CONSULTATION_LISTE
                    Return Traduire("Gestion des CDC national")
                Case Else
                    Return Traduire("CDC")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property MPDisponible As System.Windows.Visibility
        Get
            Return System.Windows.Visibility.Hidden
        End Get
    End Property

End Class
