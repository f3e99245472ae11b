''' <summary>
''' Maps the EQUATION_LINEARISATION_CI table.
''' </summary>
<Table(Name:="EQUATION_LINEARISATION_CI")>
Public Class EquationLinearisationCI
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_categorie As Integer

    ''' <summary>
    ''' Code_categorie alone is the primary key, so each category has at most one row.
    ''' </summary>
    <Column(Storage:="_Code_categorie", IsPrimaryKey:=True)>
    Public Property Code_categorie() As Integer
        Get
            Return _Code_categorie
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_categorie, value) Then
                _Code_categorie = value
                OnPropertyChanged("Code_categorie")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded through Code_categorie and matched against Categorie's primary key.
    ''' </summary>
    Private _CategorieX As EntityRef(Of Categorie)

    <Association(Storage:="_CategorieX", ThisKey:="Code_categorie")>
    Public Property CategorieX() As Categorie
        Get
            Return _CategorieX.Entity
        End Get
        Set(ByVal value As Categorie)
            _CategorieX.Entity = value
            ' Sets the backing field directly, so Code_categorie changes without a
            ' PropertyChanged. A Nothing value unlinks the category but leaves the code.
            If Not IsNothing(value) Then _Code_categorie = value.Code_categorie
        End Set
    End Property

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
            ' Set with no comparison and no event.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Copies writable public properties by reflection, CategorieX as well, and swallows errors
    ''' property by property. GetProperties has no fixed order, so the category link and
    ''' Code_categorie may be written in either order.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As EquationLinearisationCI)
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
    Public Function EstEgal(ByRef obj As EquationLinearisationCI) As Boolean
        ' Only Column properties count, so CategorieX is ignored. An obj of Nothing gives False,
        ' and two Nothing Statut values match.
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

End Class
