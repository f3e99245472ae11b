''' <summary>
''' Maps the LIGNE_INDICATEUR_ECONOMIQUE_PRODUCTION table.
''' </summary>
<Table(Name:="LIGNE_INDICATEUR_ECONOMIQUE_PRODUCTION")>
Public Class LigneIndicateurEconomiqueProduction
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through OnPropertyChanged, with the name of the property that changed, so a
    ''' listener can refresh just that property.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_ligne_indicateur_economique As Integer

    ''' <summary>
    ''' This key is one of three, with Code_periode and Code_production also marked IsPrimaryKey, so
    ''' a row is identified by the three codes together and changing any one of them makes the
    ''' object stand for another row.
    ''' </summary>
    <Column(Storage:="_Code_ligne_indicateur_economique", IsPrimaryKey:=True)>
    Public Property Code_ligne_indicateur_economique() As Integer
        Get
            Return _Code_ligne_indicateur_economique
        End Get
        Set(ByVal value As Integer)
            ' The field is written and the event raised only when IsEquals reports a difference:
            ' setting 4 over 4 raises nothing, while setting 5 over 4 stores 5 and raises
            ' "Code_ligne_indicateur_economique".
            If Not IsEquals(_Code_ligne_indicateur_economique, value) Then
                _Code_ligne_indicateur_economique = value
                OnPropertyChanged("Code_ligne_indicateur_economique")
            End If
        End Set
    End Property

    Private _Code_periode As Integer

    <Column(Storage:="_Code_periode", IsPrimaryKey:=True)>
    Public Property Code_periode() As Integer
        Get
            Return _Code_periode
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_periode, value) Then
                _Code_periode = value
                OnPropertyChanged("Code_periode")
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

    Private _Nb_decimales As Nullable(Of Integer)

    ''' <summary>
    ''' CanBeNull matches the Nullable field, so Nothing is a value the column can hold and is
    ''' distinct from 0 decimals.
    ''' </summary>
    <Column(Storage:="_Nb_decimales", CanBeNull:=True)>
    Public Property Nb_decimales() As Nullable(Of Integer)
        Get
            Return _Nb_decimales
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Nb_decimales, value) Then
                _Nb_decimales = value
                OnPropertyChanged("Nb_decimales")
            End If
        End Set
    End Property

    Private _Phase As Integer

    ''' <summary>
    ''' Phase is an ordinary column outside the key and is not nullable, so it reads 0 until a value
    ''' is set.
    ''' </summary>
    <Column(Storage:="_Phase")>
    Public Property Phase() As Integer
        Get
            Return _Phase
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Phase, value) Then
                _Phase = value
                OnPropertyChanged("Phase")
            End If
        End Set
    End Property

End Class
