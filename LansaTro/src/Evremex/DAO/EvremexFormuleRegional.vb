' Maps one regional formula row of EVREMEX_FORMULE_REGIONAL for LINQ to SQL. Four integer columns
' form the key: formula, base, application and region. Presentation and module codes are
' explicitly not part of it. Alongside come the formula text, Statut and an Obsolete flag.
' ListeMixes is an in-memory list of EvremexMix that the mapping ignores; it must be filled
' separately and is not saved with the row. Setters on the mapped columns, except Statut, raise
' PropertyChanged only when FunctionsApplication.IsEquals reports a change. Loading goes through
' the Storage fields and raises nothing.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports LansaTro.Evremex.DAO

Namespace Evremex.DAO
    <Table(Name:="EVREMEX_FORMULE_REGIONAL")> _
    Public Class EvremexFormuleRegional
        Implements INotifyPropertyChanged, ICloneable

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Passes the literal name it receives. A string that does not match a property leaves
        ''' bound controls stale.
        ''' </summary>
        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _Code_evremex_formule_regional As Integer
        ''' <summary>
        ''' First of the four key columns. Code_evremex_formule_regional,
        ''' Code_evremex_base_regional, Code_application_jalvelio and Code_region together identify
        ''' a row. A tracked row's key must not change.
        ''' </summary>
        <Column(Storage:="_Code_evremex_formule_regional", isprimarykey:=True)> _
        Public Property Code_evremex_formule_regional() As Integer
            Get
                Return Me._Code_evremex_formule_regional
            End Get
            Set(ByVal value As Integer)
                ' An equal value, as judged by FunctionsApplication.IsEquals, causes neither an
                ' assignment nor an event.
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_formule_regional, value) Then
                    Me._Code_evremex_formule_regional = value
                    OnPropertyChanged("Code_evremex_formule_regional")
                End If
            End Set
        End Property

        Private _Code_evremex_base_regional As Integer
        <Column(Storage:="_Code_evremex_base_regional", isprimarykey:=True)> _
        Public Property Code_evremex_base_regional() As Integer
            Get
                Return Me._Code_evremex_base_regional
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_base_regional, value) Then
                    Me._Code_evremex_base_regional = value
                    OnPropertyChanged("Code_evremex_base_regional")
                End If
            End Set
        End Property

        Private _Code_application_jalvelio As Integer
        <Column(Storage:="_Code_application_jalvelio", isprimarykey:=True)> _
        Public Property Code_application_jalvelio() As Integer
            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_application_jalvelio, value) Then
                    Me._Code_application_jalvelio = value
                    OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set
        End Property

        Private _Code_region As Integer
        <Column(Storage:="_Code_region", isprimarykey:=True)> _
        Public Property Code_region() As Integer
            Get
                Return Me._Code_region
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_region, value) Then
                    Me._Code_region = value
                    OnPropertyChanged("Code_region")
                End If
            End Set
        End Property

        Private _Code_evremex_presentation_regional As Integer
        ''' <summary>
        ''' IsPrimaryKey is False, so this code can change on a tracked row like any ordinary
        ''' column.
        ''' </summary>
        <Column(Storage:="_Code_evremex_presentation_regional", isprimarykey:=False)> _
        Public Property Code_evremex_presentation_regional() As Integer
            Get
                Return Me._Code_evremex_presentation_regional
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_presentation_regional, value) Then
                    Me._Code_evremex_presentation_regional = value
                    OnPropertyChanged("Code_evremex_presentation_regional")
                End If
            End Set
        End Property

        Private _Code_module_regional As Integer
        ''' <summary>
        ''' Not a key column, so it may change after the row is tracked.
        ''' </summary>
        <Column(Storage:="_Code_module_regional", isprimarykey:=False)> _
        Public Property Code_module_regional() As Integer
            Get
                Return Me._Code_module_regional
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_module_regional, value) Then
                    Me._Code_module_regional = value
                    OnPropertyChanged("Code_module_regional")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unmapped. It is Nothing until something assigns it, so callers must check for Nothing
        ''' before enumerating. Its setter raises no event and does not copy the list.
        ''' </summary>
        Private _listeMixes As List(Of EvremexMix)
        Public Property ListeMixes() As List(Of EvremexMix)
            Set(ByVal value As List(Of EvremexMix))
                Me._listeMixes = value
            End Set
            Get
                Return Me._listeMixes
            End Get
        End Property

        Private _Formule As String
        ''' <summary>
        ''' Mapped without CanBeNull. A String column accepts NULL, which loads as Nothing.
        ''' </summary>
        <Column(Storage:="_Formule")> _
        Public Property Formule() As String
            Get
                Return Me._Formule
            End Get
            Set(ByVal value As String)
                ' The comparison is left to FunctionsApplication.IsEquals, so whether Nothing and
                ' an empty string count as equal depends on that method.
                If Not FunctionsApplication.IsEquals(Me._Formule, value) Then
                    Me._Formule = value
                    OnPropertyChanged("Formule")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Assigned directly, with no comparison and no PropertyChanged, unlike the other mapped
        ''' columns.
        ''' </summary>
        Private _Statut As System.Nullable(Of Byte)
        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                Me._Statut = value
            End Set
        End Property

        Private _Obsolete As Boolean
        ''' <summary>
        ''' CanBeNull is False, so the column must hold a value. A new instance starts with Obsolete
        ''' = False.
        ''' </summary>
        <Column(Storage:="_Obsolete", canbenull:=False)> _
        Public Property Obsolete() As Boolean
            Get
                Return Me._Obsolete
            End Get
            Set(ByVal value As Boolean)
                If Not FunctionsApplication.IsEquals(Me._Obsolete, value) Then
                    Me._Obsolete = value
                    OnPropertyChanged("Obsolete")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shallow copy. Clone and original share the same ListeMixes instance, so adding to one
        ''' list changes both. They also share PropertyChanged subscribers.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function

    End Class
End Namespace
