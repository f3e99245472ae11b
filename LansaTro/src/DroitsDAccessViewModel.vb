''' <summary>
''' Base of the screens that edit an element carrying access rights (client, technician): the
''' list or the sheet, the menus of the sheet, and the presentations, workshops, modules and
''' productions of the element, whose availability follows the presentations chosen.
''' </summary>
Public MustInherit Class DroitsDAccessViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride Function GetModel() As DroitsDAccessModel
    Public MustOverride Function GetElementEnCours() As DroitsDAccessTable
    Public MustOverride ReadOnly Property MenuEffetZootechnique As MenuModele
    Public MustOverride ReadOnly Property MenuDroitsDAccess As MenuModele

    ''' <summary>
    ''' Title and menus of the screen.
    ''' </summary>
    Public Property EcranParametrageModele As New EcranParametrageModele

    Public Property EcranFicheVisibility As Visibility
        Get
            Return _ecranFicheVisibility
        End Get
        Set(value As Visibility)
            _ecranFicheVisibility = value
            OnPropertyChanged("EcranFicheVisibility")
        End Set
    End Property
    Private _ecranFicheVisibility As Visibility = Visibility.Collapsed

    Public Property EcranListeVisibility As Visibility
        Get
            Return _ecranListeVisibility
        End Get
        Set(value As Visibility)
            _ecranListeVisibility = value
            OnPropertyChanged("EcranListeVisibility")
        End Set
    End Property
    Private _ecranListeVisibility As Visibility = Visibility.Visible

    Public ReadOnly Property ListePresentations As List(Of Presentation)
        Get
            Return If(IsNothing(GetElementEnCours), Nothing, GetElementEnCours.ListePresentations)
        End Get
    End Property

    Public ReadOnly Property ListeAteliers As List(Of Atelier)
        Get
            Return If(IsNothing(GetElementEnCours), Nothing, GetElementEnCours.ListeAteliers)
        End Get
    End Property

    Public ReadOnly Property ListeModules As List(Of IModuleRegionalElement)
        Get
            Return If(IsNothing(GetElementEnCours), Nothing, GetElementEnCours.ListeModules)
        End Get
    End Property

    ''' <summary>
    ''' The productions of the element, each with its calculation actions.
    ''' </summary>
    Public ReadOnly Property ListeActionsCalcul As List(Of Production)
        Get
            Return If(IsNothing(GetElementEnCours), Nothing, GetElementEnCours.ListeProductions)
        End Get
    End Property

    ''' <summary>
    ''' Points the model at the element now shown.
    ''' </summary>
    Public Sub RafraichitModel()
        GetModel().RafraichitModel()
    End Sub

    ''' <summary>
    ''' Called first by RafraichitListes, for what the screen must settle before availability is
    ''' worked out.
    ''' </summary>
    Public Overridable Sub BeforeRafraichitListes()
    End Sub

    ''' <summary>
    ''' Shows the modules, workshops and calculation actions the chosen presentations allow (the
    ''' workshops before the actions, which follow them), then the lists again.
    ''' </summary>
    Public Sub RafraichitListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        BeforeRafraichitListes()
        Dim modele As DroitsDAccessModel = GetModel()
        modele.VerifierDisponibiliteModules()
        modele.VerifierDisponibiliteAteliers()
        modele.VerifierDisponibiliteActionsCalcul()
        If GestionInterfaces.ApplicationJalveLio.Icownic Then modele.CacherListesIcownic()
        InitListes()
    End Sub

    ''' <summary>
    ''' Has the screen read the element's lists again.
    ''' </summary>
    Public Sub InitListes()
        OnPropertyChanged("ListePresentations")
        OnPropertyChanged("ListeAteliers")
        OnPropertyChanged("ListeModules")
        OnPropertyChanged("ListeActionsCalcul")
    End Sub

End Class
