''' <summary>
''' Maps the VARIABLE_EQUATION_TYPE_EQUATION table.
''' </summary>
<Table(Name:="VARIABLE_EQUATION_TYPE_EQUATION")>
Public Class VariableEquationTypeEquation
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the three key setters; assigning VariableEquationX never raises it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' The three key columns form the composite key, so a variable can be linked only once to each
    ''' pair of application and equation type.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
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

    Private _Code_variable_equation As Integer

    <Column(Storage:="_Code_variable_equation", IsPrimaryKey:=True)>
    Public Property Code_variable_equation() As Integer
        Get
            Return _Code_variable_equation
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_variable_equation, value) Then
                _Code_variable_equation = value
                OnPropertyChanged("Code_variable_equation")
            End If
        End Set
    End Property

    Private _VariableEquationX As EntityRef(Of VariableEquation)

    ''' <summary>
    ''' With no OtherKey given, LINQ to SQL matches ThisKey against VariableEquation's primary key,
    ''' Code_variable_equation, so VariableEquationX is the variable row this link names.
    ''' </summary>
    <Association(Storage:="_VariableEquationX", ThisKey:="Code_variable_equation")>
    Public Property VariableEquationX() As VariableEquation
        Get
            Return _VariableEquationX.Entity
        End Get
        Set(ByVal value As VariableEquation)
            _VariableEquationX.Entity = value
            ' The key is copied into the field directly, bypassing the Code_variable_equation
            ' setter, so no PropertyChanged is raised for it. Assigning Nothing clears the entity
            ' but leaves the previous key in place.
            If Not IsNothing(value) Then _Code_variable_equation = value.Code_variable_equation
        End Set
    End Property

End Class
