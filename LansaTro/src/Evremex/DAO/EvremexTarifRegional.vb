' Describes one row of EVREMEX_TARIF_REGIONAL for LINQ to SQL, holding one stored price, Tarif.
' Four association properties hold related EvremexPresentation, Region, EvremexFormule and
' EvremexBase rows and copy their codes into the key fields without raising PropertyChanged.
' TarifMondial and TarifCumule carry no Column attribute, so they are not persisted; their setters
' and Tarif's keep TarifCumule equal to TarifMondial plus Tarif whenever both parts are known.
' CopyFrom and Clone duplicate a row, by reflection through the setters or as a shallow memberwise
' copy.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace Evremex.DAO

    ''' <summary>
    ''' The key spans Code_evremex_base, Code_application_jalvelio, Code_evremex_formule,
    ''' Code_evremex_presentation and Code_region, so one price is stored per combination of these
    ''' five values.
    ''' </summary>
    <Table(Name:="EVREMEX_TARIF_REGIONAL")> _
    Public Class EvremexTarifRegional
        Implements System.ComponentModel.INotifyPropertyChanged
        Implements ICloneable

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        Private _Code_evremex_base As Integer
        <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=True)> _
        Public Property Code_evremex_base() As Integer
            Get
                Return _Code_evremex_base
            End Get
            Set(ByVal value As Integer)

                ' Same pattern as each key setter here: equal values are ignored, and on a change
                ' the field is stored first, then PropertyChanged fires.
                If (Not (FunctionsApplication.IsEquals(_Code_evremex_base, value))) Then
                    _Code_evremex_base = value
                    Me.OnPropertyChanged("Code_evremex_base")
                End If
            End Set
        End Property

        Private _Code_application_jalvelio As Integer
        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer
            Get
                Return _Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_application_jalvelio, value))) Then
                    _Code_application_jalvelio = value
                    Me.OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set
        End Property

        Private _Code_evremex_formule As Integer
        <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=True)> _
        Public Property Code_evremex_formule() As Integer
            Get
                Return _Code_evremex_formule
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_evremex_formule, value))) Then
                    _Code_evremex_formule = value
                    Me.OnPropertyChanged("Code_evremex_formule")
                End If
            End Set
        End Property

        Private _Code_evremex_presentation As Integer
        <Column(Storage:="_Code_evremex_presentation", IsPrimaryKey:=True)> _
        Public Property Code_evremex_presentation() As Integer
            Get
                Return _Code_evremex_presentation
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_evremex_presentation, value))) Then
                    _Code_evremex_presentation = value
                    Me.OnPropertyChanged("Code_evremex_presentation")
                End If
            End Set
        End Property

        Private _EvremexPresentationX As EntityRef(Of EvremexPresentation)
        ''' <summary>
        ''' Assigning a presentation copies its Code_evremex_presentation straight into the key
        ''' field, so no PropertyChanged is raised. Code_application_jalvelio is not taken from it,
        ''' and assigning Nothing leaves the code as it was.
        ''' </summary>
        <Global.System.Data.Linq.Mapping.AssociationAttribute(Storage:="_EvremexPresentationX", ThisKey:="Code_evremex_presentation,Code_application_jalvelio")> _
        Public Property EvremexPresentationX() As EvremexPresentation
            Get
                Return Me._EvremexPresentationX.Entity
            End Get
            Set(ByVal value As EvremexPresentation)
                Me._EvremexPresentationX.Entity = value
                If (Not (IsNothing(value))) Then

                    Me._Code_evremex_presentation = Me._EvremexPresentationX.Entity.Code_evremex_presentation
                End If

            End Set
        End Property

        Private _Code_region As Integer
        <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
        Public Property Code_region() As Integer
            Get
                Return _Code_region
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_region, value))) Then
                    _Code_region = value
                    Me.OnPropertyChanged("Code_region")
                End If
            End Set
        End Property

        Private _RegionX As EntityRef(Of Region)
        ''' <summary>
        ''' Assigning a region writes its Code_region straight into the key field, bypassing the
        ''' Code_region setter, so listeners get no PropertyChanged; assigning Nothing clears the
        ''' reference but keeps the old code.
        ''' </summary>
        <Global.System.Data.Linq.Mapping.AssociationAttribute(Storage:="_RegionX", ThisKey:="Code_region")> _
        Public Property RegionX() As Region
            Get
                Return Me._RegionX.Entity
            End Get
            Set(ByVal value As Region)
                Me._RegionX.Entity = value
                If (Not (IsNothing(value))) Then
                    Me._Code_region = Me._RegionX.Entity.Code_region
                End If
            End Set
        End Property

        Private _TarifMondial As Nullable(Of Single)
        ''' <summary>
        ''' Not mapped to a column, so it is never loaded from or saved to the table and must be
        ''' assigned in code. After any assignment, even of the same value, TarifCumule is
        ''' recomputed when both TarifMondial and Tarif are present, without a TarifCumule
        ''' notification; for example, 2.5 and 1.5 give 4.0. Setting it to Nothing leaves
        ''' TarifCumule as it was.
        ''' </summary>
        Property TarifMondial() As Nullable(Of Single)
            Get
                Return _TarifMondial
            End Get
            Set(ByVal value As Nullable(Of Single))
                If (Not (FunctionsApplication.IsEquals(_TarifMondial, value))) Then
                    _TarifMondial = value
                    Me.OnPropertyChanged("TarifMondial")
                End If
                If (Not (IsNothing(_TarifMondial)) AndAlso Not IsNothing(_Tarif)) Then
                    _TarifCumule = _TarifMondial + _Tarif
                End If
            End Set
        End Property

        Private _TarifCumule As Nullable(Of Single)
        ''' <summary>
        ''' Also unmapped. Setting a total works backwards: with TarifMondial 4 and a new total of
        ''' 10, Tarif becomes 6 and both names are notified. If TarifMondial is Nothing, only the
        ''' total is stored and Tarif keeps its value, so TarifMondial has to be set first for Tarif
        ''' to be derived; setting the total to Nothing clears Tarif as well.
        ''' </summary>
        Property TarifCumule() As Nullable(Of Single)
            Get
                Return _TarifCumule
            End Get
            Set(ByVal value As Nullable(Of Single))
                If (Not (FunctionsApplication.IsEquals(_TarifCumule, value))) Then
                    If (IsNothing(value)) Then
                        _Tarif = Nothing
                        _TarifCumule = Nothing
                        Me.OnPropertyChanged("Tarif")
                        Me.OnPropertyChanged("TarifCumule")
                    Else
                        _TarifCumule = value
                        Me.OnPropertyChanged("TarifCumule")
                        If (Not (IsNothing(TarifMondial))) Then
                            _Tarif = _TarifCumule - _TarifMondial
                            Me.OnPropertyChanged("Tarif")
                        End If
                    End If
                End If
            End Set
        End Property

        Private _Tarif As Nullable(Of Single)
        <Column(Storage:="_Tarif", CanBeNull:=True)> _
        Public Property Tarif() As Nullable(Of Single)
            Get
                Return _Tarif
            End Get
            Set(ByVal value As Nullable(Of Single))
                ' Mirrors TarifCumule: Nothing clears both the price and the total, while a value
                ' such as 6 with TarifMondial 4 sets TarifCumule to 10; with no TarifMondial the
                ' total is left untouched.
                If (Not (FunctionsApplication.IsEquals(_Tarif, value))) Then
                    If (IsNothing(value)) Then
                        _Tarif = Nothing
                        _TarifCumule = Nothing
                        Me.OnPropertyChanged("Tarif")
                        Me.OnPropertyChanged("TarifCumule")
                    Else
                        _Tarif = value
                        Me.OnPropertyChanged("Tarif")
                        If (Not IsNothing(TarifMondial)) Then
                            _TarifCumule = _Tarif + _TarifMondial
                            Me.OnPropertyChanged("TarifCumule")
                        End If
                    End If
                End If
            End Set
        End Property

        Private _Statut As Nullable(Of Byte)
        ''' <summary>
        ''' Stored with no comparison and no PropertyChanged, so bindings are not told of changes;
        ''' Nothing is accepted.
        ''' </summary>
        <Column(Storage:="_Statut")> _
        Public Property Statut() As Nullable(Of Byte)
            Get
                Return _Statut
            End Get
            Set(ByVal value As Nullable(Of Byte))
                _Statut = value

            End Set
        End Property


        ''' <summary>
        ''' Copies each writable public property from another instance through its setter, so
        ''' TarifMondial, TarifCumule and Tarif recompute each other, and the association setters
        ''' overwrite the key fields whenever the copied related rows are set. Read-only properties
        ''' are skipped, an exception from a single property is swallowed so copying continues, and
        ''' a Nothing origin does nothing.
        ''' </summary>
        Public Sub CopyFrom(ByRef origin As EvremexTarifRegional)
            If ((Not IsNothing(origin))) Then
                Dim list As Reflection.PropertyInfo() = origin.GetType().GetProperties()
                For Each prop As Reflection.PropertyInfo In list
                    Try
                        If prop.CanWrite() Then
                            prop.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                        End If
                    Catch e As Exception
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' MemberwiseClone copies the fields only: the clone refers to the same related entity
        ''' objects and keeps the same PropertyChanged subscribers, which can tell the two apart
        ''' only through sender.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function

        Private _EvremexFormuleX As EntityRef(Of EvremexFormule)
        ''' <summary>
        ''' Joined on Code_evremex_formule; assigning an EvremexFormule copies its code straight
        ''' into the key field without notification, and Nothing keeps the old code.
        ''' </summary>
        <Association(Storage:="_EvremexFormuleX", ThisKey:="Code_evremex_formule", OtherKey:="Code_evremex_formule")>
        Public Property EvremexFormuleX() As EvremexFormule
            Get
                Return _EvremexFormuleX.Entity
            End Get
            Set(ByVal value As EvremexFormule)
                _EvremexFormuleX.Entity = value
                If Not IsNothing(value) Then _Code_evremex_formule = value.Code_evremex_formule
            End Set
        End Property

        Private _EvremexBaseX As EntityRef(Of EvremexBase)
        ''' <summary>
        ''' Works like EvremexFormuleX, keyed on Code_evremex_base: a non-Nothing EvremexBase
        ''' overwrites _Code_evremex_base without raising PropertyChanged.
        ''' </summary>
        <Association(Storage:="_EvremexBaseX", ThisKey:="Code_evremex_base", OtherKey:="Code_evremex_base")>
        Public Property EvremexBaseX() As EvremexBase
            Get
                Return _EvremexBaseX.Entity
            End Get
            Set(ByVal value As EvremexBase)
                _EvremexBaseX.Entity = value
                If Not IsNothing(value) Then _Code_evremex_base = value.Code_evremex_base
            End Set
        End Property
    End Class

End Namespace
