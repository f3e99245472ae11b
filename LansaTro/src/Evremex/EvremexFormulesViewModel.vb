' Sits between the page and EvremexFormulesModel: the constructor builds the model on the given
' repository and loads it at once. The page's actions are forwarded to the model. Grid data comes
' back through two model events that refill ListeLignes from ChargerData, with False for data read
' from the base and True for data read from a file. The setter raises PropertyChanged so a bound
' grid refreshes.
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Repository

Namespace Evremex
    Public Class EvremexFormulesViewModel
        Inherits BaseModeleParametrage

        Private _repository As IEvremexRepository
        Private WithEvents _model As EvremexFormulesModel
        Public Property ListeLignes() As DataTable
            Get
                Return _listeLignes
            End Get
            Set(ByVal value As DataTable)
                _listeLignes = value
                ' Replacing the whole table and raising the notification is what makes the bound
                ' grid redisplay.
                OnPropertyChanged("ListeLignes")
            End Set
        End Property
        Private _listeLignes As DataTable

        Public Sub New(ByVal repository As IEvremexRepository)
            _repository = repository
            _model = New EvremexFormulesModel(_repository)
            _model.InitModel()
        End Sub

        Friend Sub ExporterFichier()
            _model.ExporterFichier()
        End Sub

        Friend Sub ImporterFichier()
            _model.ImporterFichier()
        End Sub

        Friend Function ModificationApportee() As Boolean
            Return _model.ModificationApportee
        End Function

        Friend Function EnregistrerModifications() As Boolean
            Dim modifOk = _model.EnregistrerModifications()
            ' On a failed save nothing is reloaded, so the edits held by the model are not
            ' overwritten.
            If modifOk Then
                'on recharge les données
                _model.InitModel()
            End If
            Return modifOk

        End Function

        ''' <summary>
        ''' Both events call ChargerData, and its flag tells it which source has just been loaded.
        ''' </summary>
        Private Sub _model_DataGridLoadedFromBase() Handles _model.DataGridLoadedFromBase
            ListeLignes = _model.ChargerData(False)
        End Sub
        Private Sub _model_DataGridLoadedFromFile() Handles _model.DataGridLoadedFromFile
            ListeLignes = _model.ChargerData(True)
        End Sub


        Friend Function ValiderFermeture() As Boolean
            Return _model.ValiderFermeture()
        End Function
    End Class

End Namespace
