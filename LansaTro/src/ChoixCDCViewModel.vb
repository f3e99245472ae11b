''' <summary>
''' Drives a dialog for choosing a CDC, either regional on tab 0 or national on tab 1. Init puts the
''' dialog back on tab 0 and fills both lists from the model. Each property setter raises a change
''' notification only when the value actually differs. ValiderClick raises Valider only if the
''' current tab has a selection, and otherwise shows a translated message. RenvoieCDCCopie and
''' RenvoieLocation then read the chosen CDC and its location, branching on the same tab index as
''' the check.
''' </summary>
Public Class ChoixCDCViewModel
    Inherits BaseModeleParametrage

#Region "Initalisations"
    ''' <summary>
    ''' Supplies both CDC lists, and is reloaded from on each ChargerListe call.
    ''' </summary>
    Public model As New ChoixCDCModel()

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised only after ValiderSelection succeeds, so handlers can rely on RenvoieCDCCopie
    ''' returning a value.
    ''' </summary>
    Public Event Valider()

    Public Event Fermer()
#End Region

#Region "Propriétés d'affichages"


    Private _listeCDCRegionaux As List(Of EvremexCDCRegional)
    Public Property ListeCDCRegionaux As List(Of EvremexCDCRegional)
        Get
            Return _listeCDCRegionaux
        End Get
        Set(value As List(Of EvremexCDCRegional))
            If Not IsEquals(_listeCDCRegionaux, value) Then
                _listeCDCRegionaux = value
                OnPropertyChanged("ListeCDCRegionaux")
            End If
        End Set
    End Property

    Private _listeCDCNationaux As List(Of EvremexCDCNational)
    Public Property ListeCDCNationaux As List(Of EvremexCDCNational)
        Get
            Return _listeCDCNationaux
        End Get
        Set(value As List(Of EvremexCDCNational))
            If Not IsEquals(_listeCDCNationaux, value) Then
                _listeCDCNationaux = value
                OnPropertyChanged("ListeCDCNationaux")
            End If
        End Set
    End Property


    Private _selectedCDCRegional As EvremexCDCRegional
    Public Property SelectedCDCRegional As EvremexCDCRegional
        Get
            Return _selectedCDCRegional
        End Get
        Set(value As EvremexCDCRegional)
            If Not IsEquals(_selectedCDCRegional, value) Then
                _selectedCDCRegional = value
                OnPropertyChanged("SelectedCDCRegional")
            End If
        End Set
    End Property

    Private _selectedCDCNational As EvremexCDCNational
    Public Property SelectedCDCNational As EvremexCDCNational
        Get
            Return _selectedCDCNational
        End Get
        Set(value As EvremexCDCNational)
            If Not IsEquals(_selectedCDCNational, value) Then
                _selectedCDCNational = value
                OnPropertyChanged("SelectedCDCNational")
            End If
        End Set
    End Property

    ''' <summary>
    ''' 0 selects the regional list and 1 the national list. Any other value makes ValiderSelection
    ''' return False and RenvoieCDCCopie return Nothing.
    ''' </summary>
    Private _selectedTabIndex As Integer = 0
    Public Property SelectedTabIndex As Integer
        Get
            Return _selectedTabIndex
        End Get
        Set(value As Integer)
            If Not IsEquals(_selectedTabIndex, value) Then
                _selectedTabIndex = value
                OnPropertyChanged("SelectedTabIndex")
            End If
        End Set
    End Property
#End Region

#Region "Méthodes"

    Public Sub ValiderClick()
        If ValiderSelection() Then
            RaiseEvent Valider()
        Else
            MsgBox(TraitementChaines.Traduire("Choisissez d'abord un CDC !"))
        End If

    End Sub

    Public Sub FermerClick()
        RaiseEvent Fermer()
    End Sub

    Public Function ValiderSelection() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Only the selection on the visible tab counts. For example, on tab 1 with a regional CDC
        ' picked but no national one, the result is False.
        Select Case SelectedTabIndex
            Case 0
                If Not IsNothing(_selectedCDCRegional) Then Return True
            Case 1
                If Not IsNothing(_selectedCDCNational) Then Return True
            Case Else
                ' Erreur 

        End Select

        Return False
    End Function

    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Only the tab is reset here. Previous SelectedCDCRegional and SelectedCDCNational values
        ' are kept across Init calls.
        SelectedTabIndex = 0 ' reset
        ChargerListeNational()
        ChargerListeRegional()
    End Sub

    Public Sub ChargerListeNational()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeCDCNationaux = model.ChargerListeCDCNational()
    End Sub

    Public Sub ChargerListeRegional()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeCDCRegionaux = model.ChargerListeCDCRegional()
    End Sub

    Friend Function RenvoieCDCCopie() As EvremexCDCCommun

        ' Mirrors ValiderSelection, so after a successful validation this returns the same
        ' selection the check accepted.
        Select Case SelectedTabIndex
            Case 0
                If Not IsNothing(_selectedCDCRegional) Then Return _selectedCDCRegional
            Case 1
                If Not IsNothing(_selectedCDCNational) Then Return _selectedCDCNational
        End Select

        Return Nothing

    End Function

    Friend Function RenvoieLocation() As Declarations.Location
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Must stay in step with the tab mapping used by RenvoieCDCCopie.
        Select Case SelectedTabIndex
            Case 0
                Return Declarations.Location.REGIONAL
            Case 1
                Return Declarations.Location.NATIONAL
        End Select
        ' Out-of-range tab indices fall back to REGIONAL, whereas RenvoieCDCCopie returns Nothing
        ' for them.
        Return Declarations.Location.REGIONAL
    End Function

#End Region
End Class
