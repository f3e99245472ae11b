''' <summary>
''' Maps the PARAMETRE_ATELIER table.
''' </summary>
<Table(Name:="PARAMETRE_ATELIER")>
Public Class ParametreAtelier
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_atelier As Integer

    ''' <summary>
    ''' With Code_parametre this forms a two-column composite key, so each row stands for one pair
    ''' of Atelier code and parameter code.
    ''' </summary>
    <Column(Storage:="_Code_atelier", IsPrimaryKey:=True)>
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            ' Stores and notifies only when IsEquals finds that the value changed, so rewriting
            ' the same key raises nothing.
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

    Private _Code_parametre As Integer

    <Column(Storage:="_Code_parametre", IsPrimaryKey:=True)>
    Public Property Code_parametre() As Integer
        Get
            Return _Code_parametre
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_parametre, value) Then
                _Code_parametre = value
                OnPropertyChanged("Code_parametre")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' Unlike the key setters, Statut stores the value without comparing it and raises no
    ''' PropertyChanged.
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

End Class
