''' <summary>
''' Popup listing what still uses the given calculations: the ITKs and Epuisettes the model returns
''' for them.
''' </summary>
Public Class VerrousCalculView
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Each instance of this view has its own model, which Init uses for both lookups.
    ''' </summary>
    Dim _verrousModel As New VerrousModel

#Region "Propriétés"

#Region "Public"

    Private _listeCalculs As List(Of Calcul)
    Public Property ListeCalculs() As List(Of Calcul)
        Get
            Return _listeCalculs
        End Get
        Set(value As List(Of Calcul))
            _listeCalculs = value
            OnPropertyChanged("ListeCalculs")
        End Set
    End Property


    ''' <summary>
    ''' Stays Nothing until Init runs; each Init call replaces the list and raises PropertyChanged
    ''' so a bound grid reloads.
    ''' </summary>
    Private _listeITKs As List(Of ITK)
    Public Property ListeITKs() As List(Of ITK)
        Get
            Return _listeITKs
        End Get
        Set(value As List(Of ITK))
            _listeITKs = value
            OnPropertyChanged("ListeITKs")
        End Set
    End Property

    ''' <summary>
    ''' Loaded in Init from the same calculations as ListeITKs, right after it.
    ''' </summary>
    Private _listeEpuisettes As List(Of Epuisette)
    Public Property ListeEpuisettes() As List(Of Epuisette)
        Get
            Return _listeEpuisettes
        End Get
        Set(value As List(Of Epuisette))
            _listeEpuisettes = value
            OnPropertyChanged("ListeEpuisettes")
        End Set
    End Property

    ''' <summary>
    ''' Set once per Init, after both lists load. The wording depends only on the application flag,
    ''' not on whether either list is empty.
    ''' </summary>
    Private _message As String
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
            OnPropertyChanged("Message")
        End Set
    End Property


#End Region


#End Region

#Region "Methodes"

#Region "Public"

    ''' <summary>
    ''' The whole list goes to the model in one call per lookup. An empty or Nothing list is passed
    ''' on unchanged, so the result then depends on the model.
    ''' </summary>
    Friend Sub Init(ByVal ration As List(Of Calcul))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Both lists are loaded regardless of the flag below; only the message wording differs.
        ListeITKs = _verrousModel.RenvoieListeITK(ration)
        ListeEpuisettes = _verrousModel.RenvoieListeEpuisettes(ration)

        ' The Return stops the second message from overwriting the first.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Message = TraitementChaines.Traduire("Impossible de supprimer ces calculs, ils sont utilisés dans un programme alimentaire !", False, False, "")
            Return
        End If


        ' Reached only when the flag is False.
        Message = TraitementChaines.Traduire("Impossible de supprimer ces calculs, ils sont utilisés dans un Nutri Road Book ou une épuisette !", False, False, "")
    End Sub

#End Region

#End Region
End Class
