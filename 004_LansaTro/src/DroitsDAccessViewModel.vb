''' <summary>
''' Base of the pages granting access rights (region, technician): the list or the sheet is
''' shown, and the lists of modules, units, productions and calculation actions of the element
''' are made available according to its selected presentations.
''' </summary>
Public MustInherit Class DroitsDAccessViewModel
    Inherits BaseModeleParametrage

    Public MustOverride Function GetModel() As DroitsDAccessModel
    Public MustOverride Function GetElementEnCours() As DroitsDAccessTable
    Public MustOverride ReadOnly Property MenuEffetZootechnique As MenuModele
    Public MustOverride ReadOnly Property MenuDroitsDAccess As MenuModele

    Private _ecranFicheVisibility As Visibility = Visibility.Collapsed
    Public Property EcranFicheVisibility As Visibility
        Get
            Return _ecranFicheVisibility
        End Get
        Set(ByVal value As Visibility)
            _ecranFicheVisibility = value
            OnPropertyChanged("EcranFicheVisibility")
        End Set
    End Property

    Private _ecranListeVisibility As Visibility = Visibility.Visible
    Public Property EcranListeVisibility As Visibility
        Get
            Return _ecranListeVisibility
        End Get
        Set(ByVal value As Visibility)
            _ecranListeVisibility = value
            OnPropertyChanged("EcranListeVisibility")
        End Set
    End Property

    ''' <summary>Called before the lists are refreshed from the element being edited.</summary>
    Public Overridable Sub BeforeRafraichitListes()
    End Sub

    ''' <summary>The model takes the element now being edited.</summary>
    Public Sub RafraichitModel()
        GetModel().RafraichitModel()
    End Sub

    ''' <summary>
    ''' Applies the availability rules to the element's lists: modules, then units, then the
    ''' calculation actions of the productions those units allow. Icownic shows no units nor
    ''' productions.
    ''' </summary>
    Public Sub InitListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim model As DroitsDAccessModel = GetModel()
        model.VerifierDisponibiliteModules()
        model.VerifierDisponibiliteAteliers()
        model.VerifierDisponibiliteActionsCalcul()
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            model.CacherListesIcownic()
        End If
        OnPropertyChanged("")
    End Sub

    Public Sub RafraichitListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        BeforeRafraichitListes()
        InitListes()
    End Sub
End Class
