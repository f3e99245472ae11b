' Maps one row of EVREMEX_RECETTE_REGIONAL for LINQ to SQL. EvremexRecetteParametres reaches this
' entity through EvremexRecetteRegionalX, using this class's three key parts. Setters compare
' through FunctionsApplication.IsEquals and then raise PropertyChanged with the property name,
' except Code_evremex_formule_regional, which always notifies, and Statut, which never does. Clone
' gives a field-by-field copy, and CopyFrom fills this instance from an EvremexRecette by matching
' property names. EstEgal compares a chosen subset of columns, and SetCodeRecette draws a new
' recipe code from GestionDonnees.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports System.Data.Linq

Namespace Evremex.DAO
''' <summary>
''' The key spans three columns: Code_evremex_recette_regional, Code_user and Code_region_user.
''' The same recipe code can therefore exist once per user and region.
''' </summary>
<Table(Name:="EVREMEX_RECETTE_REGIONAL")> _
Public Class EvremexRecetteRegional
    Implements INotifyPropertyChanged
    Implements ICloneable

    ''' <summary>
    ''' Declared without arguments, so a handler learns only that the event fired, not which
    ''' instance raised it.
    ''' </summary>
    Public Event NomEvremexChanged()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        ' Handlers run synchronously on the calling thread, so an exception thrown by a handler
        ' propagates out of the setter that triggered it.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Private Sub OnNomEvremexChanged()
        RaiseEvent NomEvremexChanged()
    End Sub

#Region "Storage"
    Private _Code_evremex_recette_regional As Integer
    ''' <summary>
    ''' Storage points LINQ to SQL at the backing field, so loading a row fills it without the
    ''' setter and without PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Code_evremex_recette_regional", IsPrimaryKey:=True)> _
    Public Property Code_evremex_recette_regional() As Integer
        Get
            Return _Code_evremex_recette_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_evremex_recette_regional, value) = False) Then
                _Code_evremex_recette_regional = value
                OnPropertyChanged("Code_evremex_recette_regional")
            End If
        End Set
    End Property
    Private _Code_user As Integer
    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_user, value) = False) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property
    Private _Code_region_user As Integer
    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_region_user, value) = False) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _code_evremex_formule_regional As Integer
    ''' <summary>
    ''' Unlike the other setters, this one skips the IsEquals check, so assigning the current value
    ''' still raises PropertyChanged.
    ''' </summary>
    <Column(Storage:="_code_evremex_formule_regional", IsPrimaryKey:=False)>
    Public Property Code_evremex_formule_regional() As Integer
        Get
            Return _code_evremex_formule_regional
        End Get
        Set(ByVal value As Integer)
            _code_evremex_formule_regional = value
            OnPropertyChanged("Code_evremex_formule_regional")
        End Set
    End Property

    Private _Code_evremex_base_regional As Integer
    <Column(Storage:="_Code_evremex_base_regional")> _
    Public Property Code_evremex_base_regional() As Integer
        Get
            Return _Code_evremex_base_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_evremex_base_regional, value) = False) Then
                _Code_evremex_base_regional = value
                OnPropertyChanged("Code_evremex_base_regional")
            End If
        End Set
    End Property
    Private _Code_evremex_conditionnement_regional As Integer
    <Column(Storage:="_Code_evremex_conditionnement_regional")> _
    Public Property Code_evremex_conditionnement_regional() As Integer
        Get
            Return _Code_evremex_conditionnement_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_evremex_conditionnement_regional, value) = False) Then
                _Code_evremex_conditionnement_regional = value
                OnPropertyChanged("Code_evremex_conditionnement_regional")
            End If
        End Set
    End Property
    Private _Code_evremex_presentation_regional As Integer
    <Column(Storage:="_Code_evremex_presentation_regional")> _
    Public Property Code_evremex_presentation_regional() As Integer
        Get
            Return _Code_evremex_presentation_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_evremex_presentation_regional, value) = False) Then
                _Code_evremex_presentation_regional = value
                OnPropertyChanged("Code_evremex_presentation_regional")
            End If
        End Set
    End Property

    Private _Code_application_jalvelio As Integer
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=False, CanBeNull:=False)>
  Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_application_jalvelio, value) = False) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    Private _Date_creation As Date?
    <Column(Storage:="_Date_creation", CanBeNull:=True)> _
    Public Property Date_creation() As Date?
        Get
            Return _Date_creation
        End Get
        Set(ByVal value As Date?)
            If (FunctionsApplication.IsEquals(_Date_creation, value) = False) Then
                _Date_creation = value
                OnPropertyChanged("Date_creation")
            End If
        End Set
    End Property

    Private _Code_module_regional As Integer
    <Column(Storage:="_Code_module_regional", IsPrimaryKey:=False)>
    Public Property Code_module_regional() As Integer
        Get
            Return _Code_module_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_module_regional, value) = False) Then
                _Code_module_regional = value
                OnPropertyChanged("Code_module_regional")
            End If
        End Set
    End Property

    ' 0 : Eleveur
    ' 1 : Conseiller
    ' 2 : adl
    ' 3 : Regional
    Private _Statut As Byte?
    ''' <summary>
    ''' Stored unconditionally with no PropertyChanged, so listeners are not told when Statut
    ''' changes.
    ''' </summary>
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property
#End Region

#Region "Methods"

    Public Sub New()
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Every field is a value type, either Integer or a nullable, so the copy shares no data
        ' with the original. The event backing fields are copied too, so handlers subscribed to
        ' the original also receive the copy's events.
        Dim oClone As EvremexRecetteRegional = CType(Me.MemberwiseClone, EvremexRecetteRegional)
        Return oClone
    End Function

    Public Sub CopyFrom(ByRef origin As EvremexRecette)
        ' A Nothing origin leaves this instance untouched.
        If IsNothing(origin) Then
        Else
            ' Copies from an EvremexRecette, not from another regional recipe. Each origin
            ' property is looked up here by name, and only names that exist on this class with a
            ' setter are written. A value of an incompatible type makes SetValue throw, and that
            ' property is skipped. Writes go through the setters, so events fire as they would for
            ' a manual assignment.
            Dim props() As System.Reflection.PropertyInfo = origin.GetType().GetProperties
            For Each prop As System.Reflection.PropertyInfo In props
                Try
                    Dim target As System.Reflection.PropertyInfo = Me.GetType().GetProperty(prop.Name)
                    If (target IsNot Nothing) AndAlso (target.CanWrite = True) Then
                        target.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception
                    ' Ne rien faire

                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' obj must not be Nothing. Only the three key parts, base, conditionnement, presentation and
    ''' Date_creation are compared. Formule, application_jalvelio, module and Statut may differ
    ''' between two instances judged equal.
    ''' </summary>
    Public Function EstEgal(ByRef obj As EvremexRecetteRegional) As Boolean
        ' The checks run in order and stop at the first mismatch, so the order affects only how
        ' soon a mismatch is found, not the result.
        If (FunctionsApplication.IsEquals(obj.Code_user, Me.Code_user) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_evremex_recette_regional, Me.Code_evremex_recette_regional) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_region_user, Me.Code_region_user) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_evremex_base_regional, Me.Code_evremex_base_regional) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_evremex_conditionnement_regional, Me.Code_evremex_conditionnement_regional) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_evremex_presentation_regional, Me.Code_evremex_presentation_regional) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Date_creation, Me.Date_creation) = False) Then
            Return False

        End If
        Return True
    End Function

    Public Sub SetCodeRecette()
        ' Assigns through the setter, so PropertyChanged fires when the drawn code differs.
        ' Code_user and Code_region_user keep their values, so the new key pairs the drawn code
        ' with the existing user and region.
        Code_evremex_recette_regional = GestionDonnees.NewCode("EVREMEX_RECETTE_REGIONAL")
    End Sub

#End Region

End Class

End Namespace
