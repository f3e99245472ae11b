''' <summary>
''' Holds one nutrient's bounds and contributions, keyed by a nutrient code that also serves as the
''' item's selectable Code. The base bounds Mini and Maxi sit beside their Ajuste and
''' CorrigeParPosologie variants and the ApportRation and ApportMP contributions. All of these are
''' plain stored values, and nothing here computes one from another. Only AppCumule, Valeur and Ok
''' raise the inherited OnPropertyChanged notification. ElementChanged fires only when a caller
''' invokes OnElementChanged, and the class never does so itself.
''' </summary>
Public Class EvremexCDCNutrimentCommun
    Inherits SelectableItem


    Event ElementChanged()

    ''' <summary>
    ''' This method is the only way ElementChanged is raised, so outside code decides when an
    ''' element counts as changed.
    ''' </summary>
    Public Sub OnElementChanged()
        RaiseEvent ElementChanged()
    End Sub

    Public Overridable Property Code_nutriment As Integer
    Public Overridable Property Mini As System.Nullable(Of Single)
    Public Overridable Property Maxi As System.Nullable(Of Single)
    ''' <summary>
    ''' Overrides the base Code, so SelectableItem identifies this item by Code_nutriment. Changing
    ''' Code_nutriment changes Code, but no notification is raised for it.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get

            Return Code_nutriment
        End Get
    End Property

    Public Overridable Property NutrimentX As Nutriment

    ''' <summary>
    ''' ApportRation and ApportMP are non-nullable, so an unset contribution reads 0 rather than
    ''' Nothing, unlike the nullable bounds.
    ''' </summary>
    Public Property ApportRation As Single
        Get
            Return _apportRation
        End Get
        Set(ByVal value As Single)
            _apportRation = value
        End Set
    End Property

    Private _apportRation As Single

    Public Property ApportMP As Single
        Get
            Return _apportMP
        End Get
        Set(ByVal value As Single)
            _apportMP = value
        End Set
    End Property

    Private _apportMP As Single

    ''' <summary>
    ''' Setting this raises no change notification, and the same holds for the other Ajuste and
    ''' CorrigeParPosologie bounds.
    ''' </summary>
    Public Property MiniAjuste As System.Nullable(Of Single)
        Get
            Return _miniAjuste
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _miniAjuste = value
        End Set
    End Property

    Private _miniAjuste As System.Nullable(Of Single)

    Public Property MaxiAjuste As System.Nullable(Of Single)
        Get
            Return _maxiAjuste
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _maxiAjuste = value
        End Set
    End Property

    Private _maxiAjuste As System.Nullable(Of Single)

    Public Property MiniCorrigeParPosologie As System.Nullable(Of Single)
        Get
            Return _miniCorrigeParPosologie
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _miniCorrigeParPosologie = value
        End Set
    End Property

    Private _miniCorrigeParPosologie As System.Nullable(Of Single)

    Public Property MaxiCorrigeParPosologie As System.Nullable(Of Single)
        Get
            Return _maxiCorrigeParPosologie
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _maxiCorrigeParPosologie = value
        End Set
    End Property

    Private _maxiCorrigeParPosologie As System.Nullable(Of Single)
    ''' <summary>
    ''' Notifies with the literal name "AppCumule", so renaming the property without updating the
    ''' string breaks listeners that match by name.
    ''' </summary>
    Public Property AppCumule As System.Nullable(Of Single)
        Get
            Return _appCumule
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _appCumule = value
            OnPropertyChanged("AppCumule")
        End Set
    End Property

    Private _appCumule As System.Nullable(Of Single)

    Public Property Valeur As System.Nullable(Of Single)
        Get
            Return _valeur
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _valeur = value
            OnPropertyChanged("Valeur")
        End Set
    End Property

    Private _valeur As System.Nullable(Of Single)

    ''' <summary>
    ''' Ok is a free string, and nothing here restricts its values.
    ''' </summary>
    Public Property Ok As String
        Get
            Return _ok
        End Get
        Set(ByVal value As String)
            _ok = value
            OnPropertyChanged("Ok")
        End Set
    End Property

    Private _ok As String

End Class
