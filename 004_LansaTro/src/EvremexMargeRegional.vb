''' <summary>
''' Maps the EVREMEX_MARGE_REGIONAL table.
''' </summary>
<Table(Name:="EVREMEX_MARGE_REGIONAL")>
Public Class EvremexMargeRegional
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_evremex_marge_regional As Integer

    <Column(Storage:="_Code_evremex_marge_regional", IsPrimaryKey:=True)>
    Public Property Code_evremex_marge_regional() As Integer
        Get
            Return _Code_evremex_marge_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_marge_regional, value) Then
                _Code_evremex_marge_regional = value
                OnPropertyChanged("Code_evremex_marge_regional")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region")>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _Cout As String

    <Column(Storage:="_Cout")>
    Public Property Cout() As String
        Get
            Return _Cout
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Cout, value) Then
                _Cout = value
                OnPropertyChanged("Cout")
            End If
        End Set
    End Property

    Public Property IsModification As Boolean

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    Public Sub CopyFrom(ByRef origin As EvremexMargeRegional)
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
    Public Function EstEgal(ByRef obj As EvremexMargeRegional) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Public Sub SetCodeMarge()
        Code_evremex_marge_regional = NewCode("EVREMEX_MARGE_REGIONAL")
    End Sub

End Class
