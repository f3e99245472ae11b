''' <summary>
''' Maps the CRITERE_ECONOMIQUE_PRODUCTION table.
''' </summary>
<Table(Name:="CRITERE_ECONOMIQUE_PRODUCTION")>
Public Class CritereEconomiqueProduction
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_critere_economique As Integer

    ''' <summary>
    ''' Together with Code_production this forms a two-column primary key, so a row links one
    ''' economic criterion code to one production code.
    ''' </summary>
    <Column(Storage:="_Code_critere_economique", IsPrimaryKey:=True)>
    Public Property Code_critere_economique() As Integer
        Get
            Return _Code_critere_economique
        End Get
        Set(ByVal value As Integer)
            ' The setter stores and notifies only when IsEquals reports a different value, so
            ' writing the same code again raises no PropertyChanged.
            If Not IsEquals(_Code_critere_economique, value) Then
                _Code_critere_economique = value
                OnPropertyChanged("Code_critere_economique")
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

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' Statut is written straight to its field with no equality check and no PropertyChanged,
    ''' unlike the two key columns.
    ''' </summary>
    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    Private _CritereX As EntityRef(Of CritereEconomique)

    ''' <summary>
    ''' Links the CritereEconomique row matched through Code_critere_economique; reads go through
    ''' the EntityRef.
    ''' </summary>
    <Association(Storage:="_CritereX", ThisKey:="Code_critere_economique")>
    Public Property CritereX() As CritereEconomique
        Get
            Return _CritereX.Entity
        End Get
        Set(ByVal value As CritereEconomique)
            _CritereX.Entity = value
            ' Assigning a criterion copies its code into the backing field directly, so the key
            ' follows the entity without raising PropertyChanged; assigning Nothing clears the
            ' link but keeps the old code.
            If Not IsNothing(value) Then _Code_critere_economique = value.Code_critere_economique
        End Set
    End Property

End Class
