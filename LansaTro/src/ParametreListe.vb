''' <summary>
''' Maps the PARAMETRE_LISTE table.
''' </summary>
<Table(Name:="PARAMETRE_LISTE")>
Public Class ParametreListe
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_parametre As Integer

    ''' <summary>
    ''' Code_parametre and No_element form a composite key, so one Code_parametre can appear on many
    ''' rows as long as each has a different No_element.
    ''' </summary>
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

    Private _No_element As Integer

    <Column(Storage:="_No_element", IsPrimaryKey:=True)>
    Public Property No_element() As Integer
        Get
            Return _No_element
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_element, value) Then
                _No_element = value
                OnPropertyChanged("No_element")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' Unlike the other setters, this one stores the value directly with no comparison and no
    ''' PropertyChanged, so listeners are never told that Statut changed.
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

    Private _Libelle_element As String

    <Column(Storage:="_Libelle_element")>
    Public Property Libelle_element() As String
        Get
            Return _Libelle_element
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Libelle_element, value) Then
                _Libelle_element = value
                OnPropertyChanged("Libelle_element")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property of origin onto this instance by reflection, keys
    ''' included. When origin is Nothing the method does nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As ParametreListe)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Each value goes through the property setter, so every changed property
                    ' raises its event, except Statut. An exception on one property is swallowed
                    ' so that the remaining properties are still copied.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
