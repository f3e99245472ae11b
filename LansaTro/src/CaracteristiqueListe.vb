''' <summary>
''' Maps the CARACTERISTIQUE_LISTE table.
''' </summary>
<Table(Name:="CARACTERISTIQUE_LISTE")>
Public Class CaracteristiqueListe
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_caracteristique As Integer

    ''' <summary>
    ''' The key is Code_caracteristique together with No_element. Each characteristic code owns a
    ''' set of elements, and No_element must be unique within it.
    ''' </summary>
    <Column(Storage:="_Code_caracteristique", IsPrimaryKey:=True)>
    Public Property Code_caracteristique() As Integer
        Get
            Return _Code_caracteristique
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_caracteristique, value) Then
                _Code_caracteristique = value
                OnPropertyChanged("Code_caracteristique")
            End If
        End Set
    End Property

    Private _Libelle_element As String

    ''' <summary>
    ''' Libelle_element is outside the key, so changing it alters the element's label but not which
    ''' row this object maps to.
    ''' </summary>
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

    Private _No_element As String

    ''' <summary>
    ''' No_element is a String, so any ordering of these objects by it in .NET code is textual,
    ''' putting "10" before "9". "10" and "010" are also distinct values.
    ''' </summary>
    <Column(Storage:="_No_element", IsPrimaryKey:=True)>
    Public Property No_element() As String
        Get
            Return _No_element
        End Get
        Set(ByVal value As String)
            ' The field changes and PropertyChanged fires only when IsEquals finds the new text
            ' different.
            If Not IsEquals(_No_element, value) Then
                _No_element = value
                OnPropertyChanged("No_element")
            End If
        End Set
    End Property

End Class
