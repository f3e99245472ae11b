''' <summary>
''' Maps the EVREMEX_TARIF table.
''' </summary>
<Table(Name:="EVREMEX_TARIF")>
Public Class EvremexTarif
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Listeners get only this event; no ElementChanged is declared here.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_evremex_base As Integer

    ''' <summary>
    ''' Base, formula and presentation codes together are the primary key, so the table holds at
    ''' most one tariff per combination of the three.
    ''' </summary>
    <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=True)>
    Public Property Code_evremex_base() As Integer
        Get
            Return _Code_evremex_base
        End Get
        Set(ByVal value As Integer)
            ' Setters for key and value columns store and notify only when IsEquals sees a change.
            If Not IsEquals(_Code_evremex_base, value) Then
                _Code_evremex_base = value
                OnPropertyChanged("Code_evremex_base")
            End If
        End Set
    End Property

    Private _Code_evremex_formule As Integer

    <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=True)>
    Public Property Code_evremex_formule() As Integer
        Get
            Return _Code_evremex_formule
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_formule, value) Then
                _Code_evremex_formule = value
                OnPropertyChanged("Code_evremex_formule")
            End If
        End Set
    End Property

    Private _Code_evremex_presentation As Integer

    <Column(Storage:="_Code_evremex_presentation", IsPrimaryKey:=True)>
    Public Property Code_evremex_presentation() As Integer
        Get
            Return _Code_evremex_presentation
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_presentation, value) Then
                _Code_evremex_presentation = value
                OnPropertyChanged("Code_evremex_presentation")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Statut is assigned with no check and raises no PropertyChanged.
            _Statut = value
        End Set
    End Property

    Private _Tarif As Nullable(Of Single)

    ''' <summary>
    ''' Tarif is nullable, so a row can exist for a base, formula and presentation without a price.
    ''' </summary>
    <Column(Storage:="_Tarif", CanBeNull:=True)>
    Public Property Tarif() As Nullable(Of Single)
        Get
            Return _Tarif
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Tarif, value) Then
                _Tarif = value
                OnPropertyChanged("Tarif")
            End If
        End Set
    End Property

    Private _EvremexFormuleX As EntityRef(Of EvremexFormule)

    ''' <summary>
    ''' Each association maps its foreign key column to the same-named key of the related class,
    ''' which is how GetPresentations reaches EvremexPresentationX from a tariff.
    ''' </summary>
    <Association(Storage:="_EvremexFormuleX", ThisKey:="Code_evremex_formule", OtherKey:="Code_evremex_formule")>
    Public Property EvremexFormuleX() As EvremexFormule
        Get
            Return _EvremexFormuleX.Entity
        End Get
        Set(ByVal value As EvremexFormule)
            _EvremexFormuleX.Entity = value
            ' Assigning a formula copies its code straight into the backing field, skipping the
            ' Code_evremex_formule setter, so no PropertyChanged reports the key change; Nothing
            ' leaves the code untouched.
            If Not IsNothing(value) Then _Code_evremex_formule = value.Code_evremex_formule
        End Set
    End Property

    Private _EvremexPresentationX As EntityRef(Of EvremexPresentation)

    <Association(Storage:="_EvremexPresentationX", ThisKey:="Code_evremex_presentation", OtherKey:="Code_evremex_presentation")>
    Public Property EvremexPresentationX() As EvremexPresentation
        Get
            Return _EvremexPresentationX.Entity
        End Get
        Set(ByVal value As EvremexPresentation)
            _EvremexPresentationX.Entity = value
            ' As with the formula, the presentation code is overwritten silently when a
            ' presentation is assigned, and kept when Nothing is assigned.
            If Not IsNothing(value) Then _Code_evremex_presentation = value.Code_evremex_presentation
        End Set
    End Property

    Private _EvremexBaseX As EntityRef(Of EvremexBase)

    <Association(Storage:="_EvremexBaseX", ThisKey:="Code_evremex_base", OtherKey:="Code_evremex_base")>
    Public Property EvremexBaseX() As EvremexBase
        Get
            Return _EvremexBaseX.Entity
        End Get
        Set(ByVal value As EvremexBase)
            _EvremexBaseX.Entity = value
            ' Setting the base writes _Code_evremex_base without notification; since that code is
            ' part of the key, assigning a different base changes which row this object
            ' represents.
            If Not IsNothing(value) Then _Code_evremex_base = value.Code_evremex_base
        End Set
    End Property

End Class
