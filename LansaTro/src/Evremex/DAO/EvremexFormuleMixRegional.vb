' Maps one row of EVREMEX_FORMULE_MIX_REGIONAL for LINQ to SQL. Five integer columns form the
' composite key, so a row is found only by all five values together, and a nullable Statut byte
' comes with it. Because every column names a Storage field, LINQ to SQL fills those fields
' directly when loading, and no PropertyChanged is raised then. After loading, each key setter
' notifies only when FunctionsApplication.IsEquals reports a new value. Clone gives a
' field-by-field copy.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports LansaTro.Evremex.DAO

Namespace Evremex.DAO
    <Table(Name:="EVREMEX_FORMULE_MIX_REGIONAL")> _
    Public Class EvremexFormuleMixRegional
        Implements INotifyPropertyChanged, ICloneable

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raises PropertyChanged under the name passed in. Callers pass literal strings, so
        ''' renaming a property also means changing its string, or bound views stop refreshing.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _Code_evremex_formule_regional As Integer
        ''' <summary>
        ''' One of the five key columns. LINQ to SQL does not let the key of an entity it already
        ''' tracks change, so set all five before the row is attached or inserted.
        ''' </summary>
        <Column(Storage:="_Code_evremex_formule_regional", IsPrimaryKey:=True)> _
        Public Property Code_evremex_formule_regional() As Integer
            Get
                Return Me._Code_evremex_formule_regional
            End Get
            Set(ByVal value As Integer)
                ' No event unless FunctionsApplication.IsEquals returns false. For example,
                ' assigning 4 while the field already holds 4 leaves the row silent.
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_formule_regional, value) Then
                    Me._Code_evremex_formule_regional = value
                    OnPropertyChanged("Code_evremex_formule_regional")
                End If
            End Set
        End Property

        Private _Code_evremex_base_regional As Integer
        <Column(Storage:="_Code_evremex_base_regional", IsPrimaryKey:=True)> _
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
        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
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
        <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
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

        Private _Code_evremex_mix_regional As Integer
        <Column(Storage:="_Code_evremex_mix_regional", IsPrimaryKey:=True)> _
        Public Property Code_evremex_mix_regional() As Integer
            Get
                Return Me._Code_evremex_mix_regional
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_mix_regional, value) Then
                    Me._Code_evremex_mix_regional = value
                    OnPropertyChanged("Code_evremex_mix_regional")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mapped without CanBeNull. Nullable(Of Byte) lets a database NULL load as Nothing.
        ''' </summary>
        Private _Statut As System.Nullable(Of Byte)
        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                ' Assigns with no comparison and raises no PropertyChanged, so listeners never see
                ' Statut change.
                Me._Statut = value
            End Set
        End Property

        ''' <summary>
        ''' MemberwiseClone copies every field, including the hidden delegate field behind
        ''' PropertyChanged. The copy therefore notifies the same subscribers as the original, with
        ''' itself as sender.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function

    End Class
End Namespace
