''' <summary>
''' Client (regional) variant of the shared CDC management view model: it enables HorsRation from
''' the module setting, builds a CDCRegionalModel, supplies client titles and shows the raw material
''' area.
''' </summary>
Public Class CDCRegionalViewModel
    Inherits CDCCommunViewModel

    Public Sub New()
        MyBase.New()

        If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationHorsRationActive() Then
            HorsRation = True
        End If

        ' Created after HorsRation is decided, so the model's copy matches, and before Init, which
        ' loads the list through it.
        Me.model = New CDCRegionalModel()
        Me.model.HorsRation = HorsRation

        Init()
    End Sub

    Public Overrides ReadOnly Property Entete As String
        Get
            Select Case EcranEnCours
                Case EtatEcran.AJOUT
                    Return Traduire("Ajout CDC de client")
                Case EtatEcran.MODIFICATION
                    Return Traduire("Modification CDC de client")
                Case EtatEcran.CONSULTATION_LISTE
                    Return Traduire("Gestion des CDC des clients")
                Case Else
                    Return Traduire("CDC")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property MPDisponible As System.Windows.Visibility
        Get
            Return System.Windows.Visibility.Visible
        End Get
    End Property

End Class
