Option Strict On
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Repository

Namespace Evremex
    ''' <summary>
    ''' Lists the recipe snapshots of one farmer's production unit. The list is reloaded from the
    ''' repository after an add, after a delete prompt, and whenever the open recipe view model
    ''' raises Fermer.
    ''' </summary>
    Public Class ListeEvremexesViewModel
        Inherits MyBaseViewModel
        Private ReadOnly _repository As IEvremexRepository
        Private ReadOnly _atelier As Atelier
        Private ReadOnly _eleveur As Eleveur


        ''' <summary>
        ''' WithEvents, so Fermer from the recipe being added or edited reloads this list. Each add
        ''' or edit replaces it, so only the latest view model is listened to.
        ''' </summary>
        Private WithEvents _evremexVM As EvremexRecetteVM

        Public Event StatutSelectionChanged()
        Public Event EffectifChanged()

        Private _listeEvremexes As List(Of RecetteSnapshot)
        Private _recetteChoisi As RecetteSnapshot


#Region "PROPRIETES"
        Public Property ListeEvremexes() As List(Of RecetteSnapshot)
            Get
                Return _listeEvremexes
            End Get
            Private Set(ByVal value As List(Of RecetteSnapshot))
                _listeEvremexes = value
                OnPropertyChanged("ListeEvremexes")
                ' EvremexesPresentes is derived from the list, so the list must be replaced
                ' through this setter for bindings on it to refresh.
                OnPropertyChanged("EvremexesPresentes")
            End Set
        End Property

        Public Property RecetteChoisi() As RecetteSnapshot
            Get
                Return _recetteChoisi
            End Get
            Set(ByVal value As RecetteSnapshot)
                _recetteChoisi = value
                OnPropertyChanged("RecetteChoisi")
            End Set
        End Property

        Public ReadOnly Property EvremexesPresentes() As Boolean
            Get
                Return _listeEvremexes.Count <> 0
            End Get
        End Property


#End Region

        Public Sub New(ByVal repository As IEvremexRepository, ByVal atelier As Atelier, ByVal eleveur As Eleveur)
            _repository = repository
            _atelier = atelier
            _eleveur = eleveur
            ' Loads the list at once, so bindings see data as soon as the view model exists.
            GetListEvremexes()
        End Sub


        'Mise a jour de la liste des evremexes
        Private Sub GetListEvremexes()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Me.ListeEvremexes = Me._repository.RecetteRepository.GetSnapshotEvremexes(_eleveur.Code_eleveur, _atelier.Code_atelier)

        End Sub

        'Suppression d'une recette evremex
        Friend Sub SupprimerEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            ' Does nothing when no recipe is selected. The list is reloaded even when the user
            ' answers No.
            If Not IsNothing(Me.RecetteChoisi) Then
                If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & RecetteChoisi.Nom, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    MineralController.SupprimerElement(RecetteChoisi.Code)

                End If
                'actualiser liste
                GetListEvremexes()
            End If
        End Sub

        'Gestion de l'ajout d'une recette
        Friend Sub AjouterEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            'Réctupération d'un nouveau Evremex
            Dim evremex = MineralController.CreerMineralEvremex(_repository, _eleveur, _atelier)

            'Instancier le bon viewmodel avec le evremex
            _evremexVM = New EvremexRecetteVM(evremex, _repository)

            'Afficher la fenêtre d'ajout de Evremex
            Dim windows As New WindowVide
            Dim ajout As New AjoutEvremex
            ajout.DataContext = _evremexVM
            windows.Content = ajout
            ' ShowDialog blocks until the window closes, so the refresh below sees whatever was
            ' saved in it.
            windows.ShowDialog()

            'Actualiser la liste des evremexes
            GetListEvremexes()
            RaiseEvent EffectifChanged()
        End Sub

        'Gestion de la modification d'une recette
        Friend Sub ModifierEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            'Récupération d'un evremex
            Dim _controlleur As New MineralController(Me._repository)
            Dim evremex = _controlleur.GetEvremexByID(RecetteChoisi.Code)


            'instanciation du bon ViewModel
            _evremexVM = New EvremexRecetteVM(evremex, _repository)

            'Afficher la fenêtre d'ajout de Evremex
            Dim windows As New WindowVide
            Dim ajout As New AjoutEvremex
            ajout.DataContext = _evremexVM
            windows.Content = ajout
            windows.ShowDialog()

            ' After editing, the list is refreshed only by _evremexVM_Fermer, not here.
            RaiseEvent EffectifChanged()
        End Sub

        Private Sub _evremexVM_Fermer() Handles _evremexVM.Fermer
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            GetListEvremexes()

        End Sub

    End Class
End Namespace
