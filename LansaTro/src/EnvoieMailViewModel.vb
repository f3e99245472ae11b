' View model for the bulk mail screen. It holds the subject, the body, the region list and the
' technicians of the chosen region, and passes them to EnvoieMailModel when the user validates.
' Setting CodeRegionChoisi reloads ListeElements through technicienModel, so the bound list
' follows the selected region. The constructor loads the technicians before the regions. Fermer
' sets FormClosed and raises ViewModelClose so the owning view can react.
Imports System.ComponentModel
Public Class EnvoieMailViewModel
    Inherits BaseModeleParametrage

#Region "fields"
    Public Event ViewModelClose()
    Protected Overridable Sub OnViewModelClosed()
        RaiseEvent ViewModelClose()
    End Sub

    Dim _listeElements As List(Of Technicien)
    Dim _listeRegions As List(Of Region)
    ''' <summary>
    ''' Nothing until the user picks a region; the constructor's first load passes this Nothing
    ''' straight to ChargerListeElements.
    ''' </summary>
    Dim _CodeRegionChoisi As Integer?
    Dim _Sujet As String
    Dim _Corps As String
    Private _formClosed As Boolean

#End Region

#Region "Properties"

    Public WithEvents envoieMailModel As New EnvoieMailModel
    Public WithEvents technicienModel As New TechnicienModel

    Public Property ListeElements As List(Of Technicien)
        Get
            Return _listeElements
        End Get
        Set(value As List(Of Technicien))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    Public Property ListeRegions As List(Of Region)
        Get
            Return _listeRegions
        End Get
        Set(value As List(Of Region))
            _listeRegions = value
            OnPropertyChanged("ListeRegions")
        End Set
    End Property

    Public Property CodeRegionChoisi As Integer?
        Get
            Return _CodeRegionChoisi
        End Get
        Set(value As Integer?)
            _CodeRegionChoisi = value
            OnPropertyChanged("CodeRegionChoisi")
            ' Reloads on every assignment, even when the value is unchanged, and only after the
            ' change notification for the code has been raised.
            AfficherListeTechniciens()
        End Set
    End Property

    Public Property Sujet As String
        Get
            Return _Sujet
        End Get
        Set(value As String)
            _Sujet = value
            OnPropertyChanged("Sujet")
        End Set
    End Property

    Public Property Corps As String
        Get
            Return _Corps
        End Get
        Set(value As String)
            _Corps = value
            OnPropertyChanged("Corps")
        End Set
    End Property

    Public ReadOnly Property ListeRegionVisibility As System.Windows.Visibility

        Get
            ' No property-changed event is raised for this value, so the view only sees it when
            ' the binding is evaluated.
            If TechnicienModel.EditionMondialPossible Then
                Return System.Windows.Visibility.Visible
            Else
                Return System.Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property FormClosed As Boolean
        Get
            Return _formClosed
        End Get
        Set(value As Boolean)
            _formClosed = value
        End Set
    End Property
#End Region

#Region "Constructeur"
    Public Sub New()
        _formClosed = False

        ' CodeRegionChoisi is still Nothing here, so this first load runs with a null region code.
        AfficherListeTechniciens()

        ListeRegions = RegionModel.GetListeElements()
    End Sub
#End Region

#Region "User Actions"
    Public Sub AfficherListeTechniciens()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The two leading optional parameters keep their defaults; only the region code is
        ' supplied.
        ListeElements = technicienModel.ChargerListeElements(, , CodeRegionChoisi)

    End Sub

    Public Sub Valider()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Passes the current property values; all checks and per-recipient sending happen in the
        ' model, which reports back by message box.
        Call envoieMailModel.Valider(Sujet, Corps, ListeElements)

    End Sub

#End Region

#Region "User Actions"
    ''' <summary>
    ''' Always returns True. The flag is set before the event is raised, so handlers already see
    ''' FormClosed as True.
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' variable globale pour verifier que les operations ont toujours lieu
        ' donc ferme les verifications 
        FormClosed = True
        OnViewModelClosed()
        Return True
    End Function

#End Region
    
End Class
