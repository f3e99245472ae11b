' Shows the results of five connection checks (internet, FTP read, FTP write, email,
' centralisation) as translated status strings that a page can bind to. The constructor creates a
' ValidationConnexionModel and starts its background checks. Each model event is handled by
' copying the matching model string into one status property, whose setter raises PropertyChanged.
' Reconnecter blanks all five statuses.
Imports System.ComponentModel
Imports System.Net.NetworkInformation

Imports LansaTro.Services.Connexion
Public Class PageConnexionViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event NomEvremexChanged()
    ''' <summary>
    ''' The name passed here must match the property name exactly, or bindings on that property will
    ''' not refresh.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Backing fields start as Nothing, so each status reads Nothing until its check reports or
    ''' NettoyerStatutConnexion runs.
    ''' </summary>
    Private _etatConnexion As String
    Public Property EtatConnexion As String
        Get
            Return _etatConnexion
        End Get
        Set(ByVal value As String)
            _etatConnexion = value
            OnPropertyChanged("EtatConnexion")
        End Set
    End Property
    Private _etatLectureFTP As String
    Public Property EtatLectureFTP As String
        Get
            Return _etatLectureFTP
        End Get
        Set(ByVal value As String)
            _etatLectureFTP = value
            OnPropertyChanged("EtatLectureFTP")
        End Set
    End Property
    Private _etatFTP As String
    Public Property EtatFTP As String
        Get
            Return _etatFTP
        End Get
        Set(ByVal value As String)
            _etatFTP = value
            OnPropertyChanged("EtatFTP")
        End Set
    End Property
    Private _etatEmail As String
    Public Property EtatEmail As String
        Get
            Return _etatEmail
        End Get
        Set(ByVal value As String)
            _etatEmail = value
            OnPropertyChanged("EtatEmail")
        End Set
    End Property

    ''' <summary>
    ''' Clears every displayed status to an empty string; nothing here starts a new round of checks.
    ''' </summary>
    Friend Sub Reconnecter(renvoieParametresProxy As ParametresProxyModel)
        NettoyerStatutConnexion()
    End Sub

    Private _EtatCentralisation As String
    Public Property EtatCentralisation As String
        Get
            Return _EtatCentralisation
        End Get
        Set(ByVal value As String)
            _EtatCentralisation = value
            OnPropertyChanged("EtatCentralisation")
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets the Handles clauses below subscribe to this model; assigning a new instance
    ''' moves those subscriptions to it.
    ''' </summary>
    Private WithEvents _model As ValidationConnexionModel

    ''' <summary>
    ''' Always returns Collapsed, so an element bound to this stays hidden.
    ''' </summary>
    Public ReadOnly Property AfficheProxy As Windows.Visibility
        Get
            Dim retour As Windows.Visibility = Windows.Visibility.Collapsed
            Return retour
        End Get
    End Property

    Public Sub New()
        _model = New ValidationConnexionModel

        ' The checks run on a background worker and this call returns at once; results arrive
        ' later through the model events handled below.
        _model.ChargerVersion()
    End Sub

    ''' <summary>
    ''' The model raises its events from the worker thread, so these handlers, and the
    ''' PropertyChanged notifications they cause, run on that thread too.
    ''' </summary>
    Private Sub _model_ConnextionVerifie() Handles _model.ConnextionVerifie
        EtatConnexion = _model.RenvoieConnexionInternet()
    End Sub

    Private Sub _model_CentralisationVerifie() Handles _model.CentralisationVerifie
        EtatCentralisation = _model.RenvoieConnexionCentralisation

    End Sub

    Private Sub _model_FTPVerifie() Handles _model.FTPVerifie
        EtatFTP = _model.RenvoieConnexionFTP

    End Sub

    Private Sub _model_MessagerieVerifie() Handles _model.MessagerieVerifie
        EtatEmail = _model.RenvoieConnexionEmail

    End Sub

    Private Sub _model_LectureFTPVerifie() Handles _model.LectureFTPVerifie
        EtatLectureFTP = _model.RenvoieConnexionLectureFTP
    End Sub

    ''' <summary>
    ''' Each assignment raises its own PropertyChanged, so listeners get five notifications in this
    ''' order.
    ''' </summary>
    Private Sub NettoyerStatutConnexion()
        EtatConnexion = ""
        EtatCentralisation = ""
        EtatFTP = ""
        EtatEmail = ""
        EtatLectureFTP = ""
    End Sub


End Class
