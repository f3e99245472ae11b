' Lets the user pick a regional CDC, run the calculation on it, then save it either into a ration
' or as a stand-alone "hors ration" CDC. The selected CDC is mirrored into _model.CDCACalculer,
' and every action here delegates to that model. The usual call order is: a constructor loads
' ListeCDCRegionaux, the user sets CDCSource, ValiderChoixCDC turns it into CDCSelectionne and
' sets CDCValide, Valider runs the calculation and sets CalculEffectuee, and Enregistrer saves and
' closes. Closing is signalled by FormClosed followed by the ViewModelClose event.
Imports System.ComponentModel

Public Class CDCCalculViewModel
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Holds CDCACalculer, which always receives the value last assigned to CDCSelectionne, so the
    ''' view model's selection and the model's target stay the same object.
    ''' </summary>
    Private _model As CDCEleveurModel

    ''' <summary>
    ''' Shadows hides the base class events of the same names; handlers attached through this type
    ''' receive these, raised only by the two On... methods below.
    ''' </summary>
    Public Shadows Event ViewModelChanged()
    Public Shadows Event ViewModelClose()

    Protected Overridable Sub OnViewModelChanged()
        RaiseEvent ViewModelChanged()
    End Sub

    Protected Overridable Sub OnViewModelClosed()
        RaiseEvent ViewModelClose()
    End Sub
    ''' <summary>
    ''' Fixed by the constructors: False for the ration constructor and True for the parameterless
    ''' one. A later change through the setter notifies only HorsRation, not PosologieVisibility or
    ''' the headers derived from it.
    ''' </summary>
    Private _horsRation As Boolean
    Public Property HorsRation As Boolean
        Get
            Return _horsRation
        End Get
        Set(value As Boolean)
            _horsRation = value
            OnPropertyChanged("HorsRation")
        End Set
    End Property

    Public ReadOnly Property PosologieVisibility As Windows.Visibility
        Get
            If Not HorsRation Then
                Return Windows.Visibility.Visible
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    Private _OptimisationSauvegarde As Boolean = False
    Public Property OptimisationSauvegarde As Boolean
        Get
            Return _OptimisationSauvegarde
        End Get
        Set(value As Boolean)
            _OptimisationSauvegarde = value
            OnPropertyChanged("OptimisationSauvegarde")
        End Set
    End Property

    ''' <summary>
    ''' The setter raises no change notification; the class sets it to True just before raising
    ''' ViewModelClose.
    ''' </summary>
    Private _formClosed As Boolean = False
    Public Property FormClosed As Boolean
        Get
            Return _formClosed
        End Get
        Set(value As Boolean)
            _formClosed = value
        End Set
    End Property

    Private _cdcValide As Boolean
    Public Property CDCValide As Boolean
        Get
            Return _cdcValide
        End Get
        Set(ByVal value As Boolean)
            _cdcValide = value
            OnPropertyChanged("CDCValide")
        End Set
    End Property

    ''' <summary>
    ''' Both visibilities are derived from this flag, so the setter re-notifies them along with the
    ''' flag itself.
    ''' </summary>
    Private _calculEffectuee As Boolean = False
    Public Property CalculEffectuee As Boolean
        Get
            Return _calculEffectuee
        End Get
        Set(value As Boolean)
            _calculEffectuee = value
            OnPropertyChanged("CalculEffectuee")
            OnPropertyChanged("PreparationVisibility")
            OnPropertyChanged("ValidationVisibility")
        End Set
    End Property


    Public ReadOnly Property HeaderMini As String
        Get
            If Not HorsRation Then
                Return Traduire("Mini (unité/jour)")
            Else
                Return Traduire("Mini à saisir")
            End If
        End Get
    End Property

    Public ReadOnly Property HeaderMaxi As String
        Get
            If Not HorsRation Then
                Return Traduire("Maxi (unité/jour)")
            Else
                Return Traduire("Maxi à saisir")
            End If
        End Get
    End Property

    Public ReadOnly Property PreparationVisibility As Windows.Visibility
        Get
            If _calculEffectuee Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as PreparationVisibility; both follow _calculEffectuee.
    ''' </summary>
    Public ReadOnly Property ValidationVisibility As Windows.Visibility
        Get
            If Not _calculEffectuee Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Does nothing, and leaves the view open, unless the current tariff validates. It expects
    ''' CDCACalculer and its TarifEnCours to be set, as ValiderChoixCDC arranges. In ration mode the
    ''' CDC is attached to the ration before the product is saved. In hors ration mode the product
    ''' is saved first and the CDC is saved afterwards.
    ''' </summary>
    Friend Sub Enregistrer()
        If _model.CDCACalculer.TarifEnCours.Valider() Then
            If Not HorsRation Then
                _model.Ration.CdcEnCours = _model.CDCACalculer
            End If
            _model.SauvegarderProduit()
            If HorsRation Then
                _model.SauvegarderCDCHorsRation()
            End If
            ' FormClosed is set before the event so handlers already see True.
            Me.FormClosed = True
            OnViewModelClosed()
        End If
    End Sub

    Private _cdcSelectionne As EvremexCDC
    Public ReadOnly Property AfficheCDC As Windows.Visibility
        Get
            If Not IsNothing(_cdcSelectionne) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Private _listeCDCRegionaux As List(Of EvremexCDCRegional)
    Public Property ListeCDCRegionaux As List(Of EvremexCDCRegional)
        Get
            Return _listeCDCRegionaux
        End Get
        Set(ByVal value As List(Of EvremexCDCRegional))
            ' When IsEquals reports the values equal, nothing is assigned and no notification is
            ' raised.
            If Not IsEquals(_listeCDCRegionaux, value) Then
                _listeCDCRegionaux = value
                OnPropertyChanged("ListeCDCRegionaux")
            End If
        End Set
    End Property

    Private _cdcSource As EvremexCDCRegional
    Public Property CDCSource As EvremexCDCRegional
        Get
            Return _cdcSource
        End Get
        Set(ByVal value As EvremexCDCRegional)
            If Not IsEquals(_cdcSource, value) Then
                _cdcSource = value
                OnPropertyChanged("CDCSource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A non-null value marks the CDC valid. Nothing clears validity and the saved-optimisation
    ''' flag, and clears the tariff selection. That clearing acts on the previous CDC, because the
    ''' model is only updated on the last step.
    ''' </summary>
    Public Property CDCSelectionne As EvremexCDC
        Get
            Return _cdcSelectionne
        End Get
        Set(value As EvremexCDC)
            If Not IsEquals(_cdcSelectionne, value) Then
                _cdcSelectionne = value
                OnPropertyChanged("CDCSelectionne")
                OnPropertyChanged("AfficheCDC")
                If Not IsNothing(_cdcSelectionne) Then
                    CDCValide = True
                Else
                    CDCValide = False
                    OptimisationSauvegarde = False
                    If Not IsNothing(_model.CDCACalculer) AndAlso Not IsNothing(_model.CDCACalculer.TarifEnCours) Then
                        _model.CDCACalculer.TarifEnCours.NettoyerSelection()
                    End If
                End If
                _model.CDCACalculer = _cdcSelectionne

            End If
        End Set
    End Property

    ''' <summary>
    ''' Resets every flag, then clears the selection, which through the CDCSelectionne setter also
    ''' clears the tariff selection. Only after that is the product removed from the ration.
    ''' </summary>
    Friend Sub SupprimerOptimisation()
        OptimisationSauvegarde = False
        CalculEffectuee = False
        CDCSelectionne = Nothing
        CDCValide = False
        _model.SupprimerProduitRation()
    End Sub

    ''' <summary>
    ''' Ration mode: when the ration already carries a CDC to calculate, the view reopens as a
    ''' saved, already calculated optimisation, with its source regional CDC looked up again.
    ''' </summary>
    Public Sub New(ByVal ration As Ration)
        _horsRation = False
        _model = New CDCEleveurModel(ration)
        Init()
        If Not IsNothing(_model.CDCACalculer) Then
            Me.OptimisationSauvegarde = True
            ' The loop does not stop at a match: with several matches the last one wins, and with
            ' none CDCSource stays Nothing.
            For Each CDC As EvremexCDCRegional In ListeCDCRegionaux
                ' VB evaluates the left "=" first, so the two codes are compared and that Boolean
                ' result is then compared with True.
                If CDC.Code_evremex_CDC = _model.CDCACalculer.Code_evremex_CDC_regional = True Then
                    Me.CDCSource = CDC
                End If
            Next
            ' _cdcSelectionne is still Nothing here, so the setter runs fully, sets CDCValide and
            ' writes the same object back to the model.
            Me.CDCSelectionne = _model.CDCACalculer
            Me.CalculEffectuee = True
        Else
            Me.OptimisationSauvegarde = False
        End If
    End Sub

    ''' <summary>
    ''' Hors ration mode: the model is built without a ration, and no earlier selection is restored.
    ''' </summary>
    Public Sub New()
        _horsRation = True
        _model = New CDCEleveurModel()
        Init()
    End Sub

    Friend Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ChargerListeCDC()
    End Sub

    Friend Sub ChargerListeCDC()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ListeCDCRegionaux = _model.ChargerListeCDC()
        ' The visibilities are re-notified after every list load, even though they depend only on
        ' CalculEffectuee.
        OnPropertyChanged("PreparationVisibility")
        OnPropertyChanged("ValidationVisibility")
    End Sub

    Friend Function ChargerCDC(ByVal cdc As EvremexCDCRegional) As EvremexCDCRegional
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Return _model.ChargerCDC(cdc)
    End Function

    ''' <summary>
    ''' Loads the full regional CDC for CDCSource, converts it to an EvremexCDC and selects it,
    ''' which also pushes it into the model. A tariff model is created and loaded only when the CDC
    ''' has none, so an existing tariff selection is kept.
    ''' </summary>
    Friend Sub ValiderChoixCDC()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim temp As EvremexCDCRegional
        temp = ChargerCDC(CDCSource)
        Dim t As EvremexCDC = _model.ChargerCDCFromRegional(temp)
        CDCSelectionne = t

        If Not IsNothing(_model.CDCACalculer) Then
            If IsNothing(_model.CDCACalculer.TarifEnCours) Then
                _model.CDCACalculer.TarifEnCours = New CDCTarifModel()
                _model.CDCACalculer.TarifEnCours.ChargerTarifs()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Closes straight away when nothing is validated or the optimisation is already saved; Not
    ''' applies to CDCValide alone. Otherwise it asks for confirmation, and a Yes only resets the
    ''' selection and flags without closing. Every path returns True.
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If Not CDCValide Or OptimisationSauvegarde Then
            Me.FormClosed = True
            OnViewModelClosed()
        Else
            If FunctionsApplication.MsgBox(Traduire("Etes-vous sûr de vouloir abandonner les calculs en cours ?"), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then
                CDCSelectionne = Nothing
                CDCValide = False
                CalculEffectuee = False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when a CDC is validated and LancerCalcul succeeds. A failed calculation
    ''' clears CalculEffectuee, which hides the preparation and validation areas again.
    ''' </summary>
    Friend Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If _cdcValide Then
            If _model.LancerCalcul() Then
                CalculEffectuee = True
                Return True
            Else
                CalculEffectuee = False
            End If
        Else
            FunctionsApplication.MsgBox(Traduire("Vous devez sélectionner le CDC !"))
        End If
        Return False
    End Function

End Class
