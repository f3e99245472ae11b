''' <summary>
''' Maps the EQUATION_BESOIN_OLIGO table.
''' </summary>
<Table(Name:="EQUATION_BESOIN_OLIGO")>
Public Class EquationBesoinOligo
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the key and Equation setters only when IsEquals finds a different value. Statut
    ''' never raises it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_etat_satisfaction As Integer

    ''' <summary>
    ''' All four Code columns, Code_type_equation included, make up the primary key. Two equations
    ''' for the same nutriment, production and satisfaction state can therefore differ only by type.
    ''' </summary>
    <Column(Storage:="_Code_etat_satisfaction", IsPrimaryKey:=True)>
    Public Property Code_etat_satisfaction() As Integer
        Get
            Return _Code_etat_satisfaction
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_etat_satisfaction, value) Then
                _Code_etat_satisfaction = value
                OnPropertyChanged("Code_etat_satisfaction")
            End If
        End Set
    End Property

    Private _Code_nutriment As Integer

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
    Public Property Code_nutriment() As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property

    Private _Code_production As Integer

    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_production, value) Then
                _Code_production = value
                OnPropertyChanged("Code_production")
            End If
        End Set
    End Property

    Private _Code_type_equation As Integer

    <Column(Storage:="_Code_type_equation", IsPrimaryKey:=True)>
    Public Property Code_type_equation() As Integer
        Get
            Return _Code_type_equation
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_equation, value) Then
                _Code_type_equation = value
                OnPropertyChanged("Code_type_equation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The equation text is stored as given; this class never reads or parses it.
    ''' </summary>
    Private _Equation As String

    <Column(Storage:="_Equation")>
    Public Property Equation() As String
        Get
            Return _Equation
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Equation, value) Then
                _Equation = value
                OnPropertyChanged("Equation")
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
            ' Assigned without comparison or event, so a binding on Statut is not told of changes.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Copies each public writable property by reflection through its setter. A failing property is
    ''' skipped without notice and keeps its earlier value. Every property of this class is a mapped
    ''' column, so only columns are copied.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As EquationBesoinOligo)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As EquationBesoinOligo) As Boolean
        ' Compares every Column property, keys and Statut included, with Equals on the boxed
        ' values; an obj of Nothing gives False. Example: the same keys and Equation but Statut 1
        ' against Nothing gives False.
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

End Class
