''' <summary>
''' Holds the choices for a regional price calculation: presentation, packaging, delivery zone and
''' tonnage, each with its list of available options, plus a margin. Every property setter raises
''' OnPropertyChanged, so bound views refresh. ChargerTarifs fills the option lists and the margin
''' from the regional repositories. Valider requires the four choices, and CalculerTotal adds up the
''' Cout of whatever is currently set.
''' </summary>
Public Class CDCTarifModel
    Inherits BaseModeleParametrage

#Region "Properties"
    Private _PresentationX As EvremexPresentationRegional
    Public Property PresentationX As EvremexPresentationRegional
        Get
            Return _PresentationX
        End Get
        Set(ByVal value As EvremexPresentationRegional)
            ' The notification is raised on every assignment, even when the same value is set
            ' again.
            _PresentationX = value
            OnPropertyChanged("PresentationX")
        End Set
    End Property

    Private _listePresentation As List(Of EvremexPresentationRegional)
    Public Property ListePresentation As List(Of EvremexPresentationRegional)
        Get
            Return _listePresentation
        End Get
        Set(ByVal value As List(Of EvremexPresentationRegional))
            _listePresentation = value
            OnPropertyChanged("ListePresentation")
        End Set
    End Property

    Private _ZoneX As EvremexZoneRegional
    Public Property ZoneX As EvremexZoneRegional
        Get
            Return _ZoneX
        End Get
        Set(ByVal value As EvremexZoneRegional)
            _ZoneX = value
            OnPropertyChanged("ZoneX")
        End Set
    End Property

    Private _listeZone As List(Of EvremexZoneRegional)
    Public Property ListeZone As List(Of EvremexZoneRegional)
        Get
            Return _listeZone
        End Get
        Set(ByVal value As List(Of EvremexZoneRegional))
            _listeZone = value
            OnPropertyChanged("ListeZone")
        End Set
    End Property

    Private _ConditionnementX As EvremexConditionnementRegional
    Public Property ConditionnementX As EvremexConditionnementRegional
        Get
            Return _ConditionnementX
        End Get
        Set(ByVal value As EvremexConditionnementRegional)
            _ConditionnementX = value
            OnPropertyChanged("ConditionnementX")
        End Set
    End Property

    Private _listeConditionnement As List(Of EvremexConditionnementRegional)
    Public Property ListeConditionnement As List(Of EvremexConditionnementRegional)
        Get
            Return _listeConditionnement
        End Get
        Set(ByVal value As List(Of EvremexConditionnementRegional))
            _listeConditionnement = value
            OnPropertyChanged("ListeConditionnement")
        End Set
    End Property

    Private _TonnageX As EvremexTonnageRegional
    Public Property TonnageX As EvremexTonnageRegional
        Get
            Return _TonnageX
        End Get
        Set(ByVal value As EvremexTonnageRegional)
            _TonnageX = value
            OnPropertyChanged("TonnageX")
        End Set
    End Property

    ''' <summary>
    ''' NettoyerSelection clears only the four user choices; the option lists and MargeX stay
    ''' loaded, so CalculerTotal still includes the margin afterwards.
    ''' </summary>
    Friend Sub NettoyerSelection()
        PresentationX = Nothing
        ConditionnementX = Nothing
        TonnageX = Nothing
        ZoneX = Nothing
    End Sub
    Private _listeTonnage As List(Of EvremexTonnageRegional)
    Public Property ListeTonnage As List(Of EvremexTonnageRegional)
        Get
            Return _listeTonnage
        End Get
        Set(ByVal value As List(Of EvremexTonnageRegional))
            _listeTonnage = value
            OnPropertyChanged("ListeTonnage")
        End Set
    End Property

#Region "Marge"
    Private _MargeX As EvremexMargeRegional
    Public Property MargeX As EvremexMargeRegional
        Get
            Return _MargeX
        End Get
        Set(ByVal value As EvremexMargeRegional)
            _MargeX = value
            OnPropertyChanged("MargeX")
        End Set
    End Property
#End Region
#End Region

    Friend Sub ChargerTarifs()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Each list assignment goes through its property, so every list raises its own change
        ' notification.
        ListePresentation = BaseRepository.EvremexRegionalPresentationRepository.GetListePresentationDispo()
        ListeZone = BaseRepository.EvremexRegionalZoneRepository.GetListeZoneDispo()
        ListeConditionnement = BaseRepository.EvremexRegionalRepository.GetListeConditionnementDispo()
        ListeTonnage = BaseRepository.EvremexRegionalTonnageRepository.GetListeTonnageDispo()
        ' The margin is a single value loaded with the lists and is not chosen by the user.
        MargeX = BaseRepository.EvremexRegionalMargeRepository.GetMarge()
    End Sub

    Friend Function Valider() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The checks run in a fixed order, and only the first missing choice is reported before
        ' returning False.
        If IsNothing(PresentationX) Then
            MsgBox(Traduire("Vous devez sélectionner la présentation !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        ElseIf IsNothing(ConditionnementX) Then
            MsgBox(Traduire("Vous devez sélectionner le conditionnement !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        ElseIf IsNothing(ZoneX) Then
            MsgBox(Traduire("Vous devez sélectionner la zone de livraison !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        ElseIf IsNothing(TonnageX) Then
            MsgBox(Traduire("Vous devez sélectionner le tonnage !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If
        Return True
    End Function

    Friend Function CalculerTotal() As Single
        Try
            ' Val reads the leading number of each Cout and gives 0 when there is none. Example:
            ' presentation "10" and tonnage "2.5", with nothing else set, give 12.5.
            Dim somme As Single = 0
            If Not IsNothing(PresentationX) Then
                somme = somme + Val(PresentationX.Cout)
            End If

            If Not IsNothing(ConditionnementX) Then
                somme = somme + Val(ConditionnementX.Cout)
            End If

            If Not IsNothing(ZoneX) Then
                somme = somme + Val(ZoneX.Cout)
            End If

            If Not IsNothing(TonnageX) Then
                somme = somme + Val(TonnageX.Cout)
            End If

            ' The margin is added whenever it is loaded, even though Valider does not require it.
            If Not IsNothing(MargeX) Then
                somme = somme + Val(MargeX.Cout)
            End If
            Return somme
        Catch ex As Exception
            ' On any error the message is logged and sent, and the total falls back to 0.
            EcritLog(ex.Message)
            EnvoieLog(True, False)
            Return 0
        End Try
    End Function

End Class
