' Maps one row of the MODULE_REGIONAL table for LINQ to SQL and exposes it as a selectable item
' whose Code is the primary key. Setters other than Statut's compare old and new values through
' FunctionsApplication.IsEquals and raise a property change only when they differ, so reassigning
' the same value does not refresh bound views.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel

<Table(Name:="MODULE_REGIONAL")> _
Public Class ModuleRegional
    Inherits SelectableItem

    Public Sub New()
        MyBase.New()
    End Sub

    Private _Code_module_regional As Integer

    <Column(Storage:="_Code_module_regional", IsPrimaryKey:=True)> _
    Public Property Code_module_regional() As Integer
        Get
            Return _Code_module_regional
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_module_regional, value) Then
                _Code_module_regional = value
                OnPropertyChanged("Code_module_regional")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable column, so a row without a parent value is stored and read back as SQL NULL.
    ''' </summary>
    Private _Code_module_regional_parent As Integer?
    <Column(Storage:="_Code_module_regional_parent", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_module_regional_parent() As Integer?
        Get
            Return _Code_module_regional_parent
        End Get
        Set(ByVal value As Integer?)
            If Not FunctionsApplication.IsEquals(_Code_module_regional_parent, value) Then
                _Code_module_regional_parent = value
                OnPropertyChanged("Code_module_regional_parent")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The base-class identity comes from the primary key, so two instances loaded for the same row
    ''' report the same Code.
    ''' </summary>
    Public Overrides ReadOnly Property Code() As Integer
        Get
            Return Code_module_regional
        End Get
    End Property

    Private _Nom As String
    <Column(Storage:="_Nom")> _
    Public Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _Statut As Byte?
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            ' Assigned with no equality check and no notification, so changing only this value
            ' does not update bound views.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Every field is a value type, a nullable value or a string, so this shallow copy shares no
    ''' mutable state with the original.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return MemberwiseClone()
    End Function
End Class
