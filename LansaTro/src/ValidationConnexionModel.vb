' Runs five connectivity checks one after another on a BackgroundWorker and reports each result
' through its own event. Each Boolean setter stores its value and immediately raises its event,
' even when the value is unchanged, so a listener hears about each check as soon as it finishes.
' The order is internet, FTP read, FTP write, email, centralisation. The Renvoie functions turn
' the stored flags into translated text for display.
Imports System.Net.NetworkInformation
Imports LansaTro.Services.Connexion

Public Class ValidationConnexionModel
    Public Event ConnextionVerifie()
    Public Event LectureFTPVerifie()
    Public Event FTPVerifie()
    Public Event MessagerieVerifie()
    Public Event CentralisationVerifie()

    ''' <summary>
    ''' Replaced by a fresh worker on every ChargerVersion call.
    ''' </summary>
    Private versionWorker As New System.ComponentModel.BackgroundWorker

    Private _connexionInternet As Boolean
    Public Property ConnexionInternet As Boolean
        Get
            Return _connexionInternet
        End Get
        Set(value As Boolean)
            _connexionInternet = value
            RaiseEvent ConnextionVerifie()
        End Set
    End Property
    Private _connexionLectureFTP As Boolean
    Public Property ConnexionLectureFTP As Boolean
        Get
            Return _connexionLectureFTP
        End Get
        Set(value As Boolean)
            _connexionLectureFTP = value
            RaiseEvent LectureFTPVerifie()
        End Set
    End Property
    Private _connexionFTP As Boolean
    Public Property ConnexionFTP As Boolean
        Get
            Return _connexionFTP
        End Get
        Set(value As Boolean)
            _connexionFTP = value
            RaiseEvent FTPVerifie()
        End Set
    End Property
    Private _connexionEmail As Boolean
    Public Property ConnexionEmail As Boolean
        Get
            Return _connexionEmail
        End Get
        Set(value As Boolean)
            _connexionEmail = value
            RaiseEvent MessagerieVerifie()
        End Set
    End Property
    Private _connextionCentralisation As Boolean
    Public Property ConnextionCentralisation As Boolean
        Get
            Return _connextionCentralisation
        End Get
        Set(value As Boolean)
            _connextionCentralisation = value
            RaiseEvent CentralisationVerifie()
        End Set
    End Property

    Private _parametresProxy As ParametresProxyModel
    Public Sub ChargerVersion(Optional parametresProxy As ParametresProxyModel = Nothing)
        ' A new worker per call means the DoWork handler below is attached once to this instance;
        ' calling again starts a second, independent run.
        versionWorker = New System.ComponentModel.BackgroundWorker

        versionWorker.WorkerReportsProgress = False

        AddHandler versionWorker.DoWork, AddressOf WorkerChargerVersion
        versionWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. For the checks that return strings, any non-empty result
    ''' counts as success, and an empty string counts as failure.
    ''' </summary>
    Private Sub WorkerChargerVersion()
        If GestionConnexion.ConnexionInternetActive <> "" Then
            ConnexionInternet = True
        Else
            ConnexionInternet = False
        End If
        If GestionConnexion.ValiderPossibiliteLecture() Then
            ConnexionLectureFTP = True
        Else
            ConnexionLectureFTP = False
        End If
        If GestionConnexion.ValiderPossibiliteEcriture() <> "" Then
            ConnexionFTP = True
        Else
            ConnexionFTP = False
        End If
        ' The Boolean returned by the mail call becomes the email status directly, with no
        ' conversion.
        ConnexionEmail = GestionMail.EnvoieMessageParMail("verification@messagerie.example", "test", "test")
        ' Same write check as the FTP one, but with True passed; its non-empty result is what
        ' marks centralisation as reachable.
        If GestionConnexion.ValiderPossibiliteEcriture(True) <> "" Then
            ConnextionCentralisation = True
        Else
            ConnextionCentralisation = False
        End If
    End Sub

    Friend Function RenvoieConnexionLectureFTP() As String
        Return BoolToString(_connexionLectureFTP)
    End Function

    Public Function RenvoieConnexionInternet() As String
        Return BoolToString(_connexionInternet)
    End Function
    Public Function RenvoieConnexionFTP() As String
        Return BoolToString(_connexionFTP)
    End Function
    Public Function RenvoieConnexionEmail() As String
        Return BoolToString(_connexionEmail)
    End Function
    Public Function RenvoieConnexionCentralisation() As String
        Return BoolToString(_connextionCentralisation)
    End Function

    ''' <summary>
    ''' True maps to the translation of "connecté" and False to that of "pas de connexion"; the
    ''' displayed text therefore depends on GestionTraduction.
    ''' </summary>
    Private Function BoolToString(valeur As Boolean) As String
        Dim retour As String
        If valeur Then
            retour = GestionTraduction.Traduire("connecté")
        Else
            retour = GestionTraduction.Traduire("pas de connexion")
        End If
        Return retour
    End Function

End Class
