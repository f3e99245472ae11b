' Binds the proxy host, identifier and password for a WPF view and turns them into a validated
' ParametresProxyModel. Setters raise a change notification only when the value differs. Reconnect
' builds a fresh model from the current fields. If the model is valid it raises
' ReconnectionCalled; otherwise it shows a translated prompt. RenvoieParametresProxy returns the
' last model built, so it is Nothing before the first Reconnect.
Imports System.Windows

Public Class ParametresProxyViewModel
    Inherits MyBaseViewModel

    Private _hoteProxy As String
    Private _idProxy As String
    Private _pwdProxy As String
    Private _model As ParametresProxyModel

    Public ReadOnly Property AfficheProxy() As Visibility
        Get
            ' Always Collapsed, so any controls bound to it stay hidden.
            Return Visibility.Collapsed
        End Get
    End Property

    Public Property HoteProxy() As String
        Get
            Return _hoteProxy
        End Get
        Set(ByVal value As String)
            ' OnPropertyChanged fires only when FunctionsApplication.IsEquals reports a
            ' difference, which avoids redundant view refreshes.
            If Not FunctionsApplication.IsEquals(_hoteProxy, value) Then
                _hoteProxy = value
                Me.OnPropertyChanged("HoteProxy")
            End If
        End Set
    End Property

    Public Property IdProxy() As String
        Get
            Return _idProxy
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_idProxy, value) Then
                _idProxy = value
                Me.OnPropertyChanged("IdProxy")
            End If
        End Set
    End Property

    Public Property PwdProxy() As String
        Get
            Return _pwdProxy
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_pwdProxy, value) Then
                _pwdProxy = value
                Me.OnPropertyChanged("PwdProxy")
            End If
        End Set
    End Property

    Public Event ReconnectionCalled()
    Public Sub Reconnect()
        If ValiderParametres() Then
            RaiseEvent ReconnectionCalled()
        Else
            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Veuillez saisir des paramètres du serveur proxy"), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

    Private Function ValiderParametres() As Boolean
        ' The model is replaced on every validation, including failed ones, so
        ' RenvoieParametresProxy can return invalid values after a refused attempt.
        _model = New ParametresProxyModel(_hoteProxy, _idProxy, _pwdProxy)
        Return _model.ValiderDonnees()
    End Function

    Friend Function RenvoieParametresProxy() As ParametresProxyModel
        Return _model
    End Function

End Class
