' Sets up the startup screen and drives the startup sequence through a DemarrageModel. Its
' bindable properties raise OnPropertyChanged so the view can show or hide the logo and a waiting
' message. InitAppli runs the model's setup steps, hides the logo, loads the INI and then shows
' the logo. StartApplication hands over to the model. While it works, the model raises events that
' the handlers at the end of this class turn into changes to these same properties.
Imports System.Windows

Public Class DemarrageViewModel : Inherits BaseModeleParametrage

#Region "Events"
    Event FermetureDemande()
#End Region

#Region "Declarations"
    Private _messageAvertissement As String = ""
    Private _messageVisibility As Visibility = Visibility.Collapsed
    Private _logoVisibility As Visibility = Visibility.Collapsed
    Private _logoSource As String
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below receive this model's events; each view
    ''' model creates its own model.
    ''' </summary>
    Private WithEvents _demarrageModel As New DemarrageModel

#End Region

#Region "Proprietes"
    Public Property MessageAvertissement As String
        Get
            Return _messageAvertissement
        End Get
        Set(value As String)
            _messageAvertissement = value
            ' Every set raises the notification, even when the value has not changed.
            OnPropertyChanged("MessageAvertissement")
        End Set
    End Property

    Public Property MessageVisibility As Visibility
        Get
            Return _messageVisibility
        End Get
        Set(value As Visibility)
            _messageVisibility = value
            OnPropertyChanged("MessageVisibility")
        End Set
    End Property

    Public Property LogoVisibility As Visibility
        Get
            Return _logoVisibility
        End Get
        Set(value As Visibility)
            _logoVisibility = value
            OnPropertyChanged("LogoVisibility")
        End Set
    End Property

    Public Property LogoSource As String
        Get
            Return _logoSource
        End Get
        Set(value As String)
            _logoSource = value
            OnPropertyChanged("LogoSource")
        End Set
    End Property
#End Region

#Region "Methodes"
    Friend Sub InitAppli()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The model sets the version, the folders, the logger and any pending ApplicationTemp
        ' install, in that order, before the INI is read.
        _demarrageModel.InitAppli()


        ' The logo stays collapsed while ChargerIni runs, because the logo path comes from the
        ' INI.
        CacherLogo()
        _demarrageModel.ChargerIni()
        AfficherLogoApplication()

    End Sub


    Friend Sub StartApplication()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The model raises LogoChanged, MessageChanged and MessageClosed during this call, and the
        ' handlers below run synchronously inside it.
        _demarrageModel.StartApplication()

    End Sub

#End Region

#Region "Fonctions"
    ''' <summary>
    ''' Rend l'image logo invisible
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CacherLogo()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        EcritLog("Cacher logo")
        LogoVisibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Affiche le logo si possible et charge le logo dans l'icone
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AfficherLogoApplication()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ''Changement du logo
        '-----------------------
        EcritLog("AfficherLogoApplication")
        ' The logo is hidden first, so a missing file leaves it collapsed; LogoSource keeps its
        ' previous path in that case.
        CacherLogo()
        GestionInterfaces.InitLogoParIni()
        Dim Logopath = REP_Appli + GestionInterfaces.ApplicationJalveLio.GetLogoPath
        ' Dir returns an empty string when no file matches, which is the missing-logo case.
        If Dir(Logopath) <> "" Then
            LogoSource = Logopath
            LogoVisibility = Visibility.Visible
        Else
            LogoVisibility = Visibility.Collapsed
        End If

        ''changement de l'icone ( icone du formulaire en haut a gauche )
        '----------------------------------------------------------------
        EcritLog("ChangerIconeApplication")
        ChangerIconeApplication(MyMainWindow)


    End Sub

    Private Sub AfficherMessage(message As String)
        MessageVisibility = Visibility.Visible
        MessageAvertissement = message
    End Sub

    Private Sub CacherMessage()
        ' Only the visibility changes; the last message text stays in MessageAvertissement.
        MessageVisibility = Visibility.Collapsed
    End Sub

    Private Sub _demarrageModel_LogoChanged() Handles _demarrageModel.LogoChanged
        AfficherLogoApplication()
    End Sub

    Private Sub _demarrageModel_MessageChanged() Handles _demarrageModel.MessageChanged
        ' The model stores the text before raising the event, so this read gets the current
        ' message.
        AfficherMessage(_demarrageModel.MessageAAfficher)
    End Sub

    Private Sub _demarrageModel_MessageClosed() Handles _demarrageModel.MessageClosed
        CacherMessage()
    End Sub

    Private Sub _demarrageModel_FermetureDemande() Handles _demarrageModel.FermetureDemande
        RaiseEvent FermetureDemande()
    End Sub

#End Region

End Class
