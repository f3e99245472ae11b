''' <summary>
''' Maps the CARACTERISTIQUE table.
''' </summary>
<Table(Name:="CARACTERISTIQUE")>
Public Class Caracteristique
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each column setter calls this after its stored value has changed, passing the property name
    ''' so that bindings to that property refresh.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_caracteristique As Integer

    <Column(Storage:="_Code_caracteristique", IsPrimaryKey:=True)>
    Public Property Code_caracteristique() As Integer
        Get
            Return _Code_caracteristique
        End Get
        Set(ByVal value As Integer)
            ' The setter notifies only when IsEquals reports that the new key differs, so
            ' assigning the same value raises nothing.
            If Not IsEquals(_Code_caracteristique, value) Then
                _Code_caracteristique = value
                OnPropertyChanged("Code_caracteristique")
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
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This property has no Column attribute, so the table mapping neither reads nor writes it. It
    ''' holds only what callers set in memory and raises no PropertyChanged.
    ''' </summary>
    Public Property NomAffichage As String

End Class
