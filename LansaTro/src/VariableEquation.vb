''' <summary>
''' Maps the VARIABLE_EQUATION table.
''' </summary>
<Table(Name:="VARIABLE_EQUATION")>
Public Class VariableEquation
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the three setters through OnPropertyChanged, and only when IsEquals reports a
    ''' changed value.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_variable_equation As Integer

    ''' <summary>
    ''' Code_variable_equation is the single key; VARIABLE_EQUATION_TYPE_EQUATION rows refer to it
    ''' through their own Code_variable_equation column.
    ''' </summary>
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

    Private _Nom As String

    ''' <summary>
    ''' Nom and Description are plain mapped text columns; LINQ to SQL fills their fields directly
    ''' through Storage when loading, so only assignments from code go through these setters and
    ''' notify.
    ''' </summary>
    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _Description As String

    <Column(Storage:="_Description")>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Description, value) Then
                _Description = value
                OnPropertyChanged("Description")
            End If
        End Set
    End Property

End Class
