''' <summary>
''' Maps the TYPE_PRODUCTION table.
''' </summary>
<Table(Name:="TYPE_PRODUCTION")>
Public Class TypeProduction
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ' Production codes the callers name, with no value anywhere in the program: chosen after CodesProductions.
    Public Const PRODUCTION_CHAIR As Integer = 61
    Public Const vache As Integer = 62

    Private _Code_type_production As Integer

    ''' <summary>
    ''' Code_type_production is the only mapped column; NomTraduction has no Column attribute, so it
    ''' is never loaded from or saved to TYPE_PRODUCTION.
    ''' </summary>
    <Column(Storage:="_Code_type_production", IsPrimaryKey:=True)>
    Public Property Code_type_production() As Integer
        Get
            Return _Code_type_production
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_production, value) Then
                _Code_type_production = value
                OnPropertyChanged("Code_type_production")
            End If
        End Set
    End Property

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' An empty cache means not yet looked up. RenvoieNom is then called with the code and
            ' the upper-cased runtime class name, "TYPEPRODUCTION" here. An empty result is looked
            ' up again on the next read, and the cache is not cleared when Code_type_production
            ' changes.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_type_production, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
