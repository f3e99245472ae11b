''' <summary>
''' Maps the OPTION_CALCUL_MINERAL table.
''' </summary>
<Table(Name:="OPTION_CALCUL_MINERAL")>
Public Class OptionCalculMineral
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Listeners receive the name of the changed property as written in the class. The event is
    ''' raised only from OnPropertyChanged.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_option_calcul_mineral As Integer

    ''' <summary>
    ''' Storage makes LINQ to SQL write _Code_option_calcul_mineral directly when loading, bypassing
    ''' the setter, so loaded rows raise no notification.
    ''' </summary>
    <Column(Storage:="_Code_option_calcul_mineral", IsPrimaryKey:=True)>
    Public Property Code_option_calcul_mineral() As Integer
        Get
            Return _Code_option_calcul_mineral
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_option_calcul_mineral, value) Then
                _Code_option_calcul_mineral = value
                OnPropertyChanged("Code_option_calcul_mineral")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            ' Nom follows the same rule as the key: assignment and PropertyChanged happen only
            ' when IsEquals reports a new value.
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

End Class
