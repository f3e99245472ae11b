''' <summary>
''' Singleton viewmodel holding the four module-group visibilities of the Sandifeed menu. They
''' default to Visible until InitModules sets them.
''' </summary>
Public Class MenuSandifeedView
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' ExecutionAndPublication creates one instance, even under concurrent first access.
    ''' </summary>
    Private Shared ReadOnly _instance As New System.Lazy(Of MenuSandifeedView)(Function() _
          New MenuSandifeedView(), System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    ''' <summary>
    ''' The first read builds the instance through the Lazy and every later read returns that same
    ''' object, so callers of InitModules and the views bound to it share one set of group
    ''' visibilities.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As MenuSandifeedView
        Get
            Return _instance.Value
        End Get
    End Property

#Region "Propriétés Menu Principal"

    ''' <summary>
    ''' Each of the four fields sits at the enum's default value until InitModules assigns it.
    ''' </summary>
    Private _gestionProduitVisibility As Windows.Visibility
    Public Property GestionProduitVisibility() As Windows.Visibility
        Get
            Return _gestionProduitVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionProduitVisibility = value
            ' The name passed to OnPropertyChanged must match the property name exactly, or
            ' bindings are not refreshed; the same holds for the other three setters.
            OnPropertyChanged("GestionProduitVisibility")
        End Set
    End Property


    Private _gestionRationVisibility As Windows.Visibility
    Public Property GestionRationVisibility() As Windows.Visibility
        Get
            Return _gestionRationVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionRationVisibility = value
            OnPropertyChanged("GestionRationVisibility")
        End Set
    End Property

    Private _gestionEleveurVisibility As Windows.Visibility
    Public Property GestionEleveurVisibility() As Windows.Visibility
        Get
            Return _gestionEleveurVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionEleveurVisibility = value
            OnPropertyChanged("GestionEleveurVisibility")
        End Set
    End Property


    ''' <summary>
    ''' Despite its name, this field holds the visibility of the EvreMex group.
    ''' </summary>
    Private _gestionCrystalVisibility As Windows.Visibility
    Public Property GestionCrystalVisibility() As Windows.Visibility
        Get
            Return _gestionCrystalVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionCrystalVisibility = value
            OnPropertyChanged("GestionCrystalVisibility")
        End Set
    End Property


    ''' <summary>
    ''' Each call re-reads the module flags, so calling it again after module settings change
    ''' updates all four groups at once, provided db and PARAM_APPLI are set.
    ''' </summary>
    Public Sub InitModules()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Without a database or PARAM_APPLI nothing changes, and the groups keep their current
        ' visibility.
        If Not IsNothing(db) AndAlso Not IsNothing(PARAM_APPLI) Then

            ' Each module flag maps to Visible or Collapsed. For example, with rations active and
            ' farmers inactive, GestionRationVisibility becomes Visible and
            ' GestionEleveurVisibility becomes Collapsed.
            If ModuleRegionalViewModel.EstGestionProduitsActive Then
                GestionProduitVisibility = Windows.Visibility.Visible
            Else
                GestionProduitVisibility = Windows.Visibility.Collapsed
            End If

            If ModuleRegionalViewModel.EstGestionEleveursActive Then
                GestionEleveurVisibility = Windows.Visibility.Visible
            Else
                GestionEleveurVisibility = Windows.Visibility.Collapsed
            End If

            If ModuleRegionalViewModel.EstGestionRationsActive Then
                GestionRationVisibility = Windows.Visibility.Visible
            Else
                GestionRationVisibility = Windows.Visibility.Collapsed
            End If

            ' When the loaded application is Icownic, the EvreMex group is always hidden,
            ' whatever the module settings.
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                GestionCrystalVisibility = Windows.Visibility.Collapsed
            Else
                ' EstEvreMexActive is consulted only outside Icownic, whereas MenuIcownicView ties
                ' its mineral group to a different module check.
                If ModuleRegionalViewModel.EstEvreMexActive() Then
                    GestionCrystalVisibility = Windows.Visibility.Visible
                Else
                    GestionCrystalVisibility = Windows.Visibility.Collapsed
                End If
            End If

        End If

    End Sub

#End Region

End Class
