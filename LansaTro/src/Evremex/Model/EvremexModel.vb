' Holds the Evremex recipe parameters and ration being edited, and loads the stored parameters for
' a ration. Loading and the uniqueness check go through shared EvremexRepository members, not the
' IEvremexRepository instance kept by the first constructor. Each constructor fills a different
' part of the state. An instance built with an atelier code has no repository, and one built
' without arguments has neither a repository nor a mix model.
Imports LansaTro.Evremex.Repository
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model

Namespace Evremex.Model
    Public Class EvremexModel

        ''' <summary>
        ''' Set only by the constructor that takes a repository.
        ''' </summary>
        Private _repository As IEvremexRepository
        Private _recetteEnCours As EvremexRecetteParametres
        Private _recetteSource As New EvremexRecetteParametres
        Private _parametresRecetteEnCours As EvremexRecetteParametres
        Private _parametresRecetteSource As New EvremexRecetteParametres
        Private _mixViewModel As EvremexMixModel
        Private _RationEnCours As Ration

        Public Sub New(repository As IEvremexRepository)
            _repository = repository
        End Sub

        Public Property RecetteEnCours As EvremexRecetteParametres
            Get
                Return _recetteEnCours
            End Get
            Set(value As EvremexRecetteParametres)
                _recetteEnCours = value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing both when no parameters exist for the ration and when loading throws.
        ''' The exception is logged but not rethrown, so callers cannot tell the two apart.
        ''' </summary>
        Friend Function ChargerFromBase(ration As Ration) As EvremexRecetteParametres

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try

                ' A shared EvremexRepository member is called, so loading works even when
                ' _repository is Nothing.
                Dim evremexParams = EvremexRepository.ChargerEvremex(ration)

                If (IsNothing(evremexParams)) Then
                    Return Nothing
                Else
                    Return evremexParams
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                Return Nothing
            End Try


        End Function

        Public Sub New(codeAtelier As Integer)
            ' Only this constructor creates _mixViewModel.
            _mixViewModel = New EvremexMixModel(codeAtelier)
        End Sub

        Public Sub New()

        End Sub

        Public Property ParametresRecetteEnCours As EvremexRecetteParametres
            Get
                Return _parametresRecetteEnCours
            End Get
            Set(value As EvremexRecetteParametres)
                _parametresRecetteEnCours = value
            End Set
        End Property

        Public Property RationEnCours As Ration
            Get
                Return _RationEnCours
            End Get
            Set(value As Ration)
                _RationEnCours = value
            End Set
        End Property

        Private Function Valider() As Boolean
            ' Accepts every state; no checks are made.
            Return True
        End Function

        Private Shared Function IsBaseEvremexUnique(recette As EvremexRecetteParametres) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' Delegates to the shared repository check for the given recipe.
            Return EvremexRepository.IsBaseEvremexUnique(recette)
        End Function
    End Class
End Namespace
