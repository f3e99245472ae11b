''' <summary>
''' One formula of a LIBRA file: its formulation code, its nutrients, the colour telling how
''' well it matched the products (1 matched, 2 not found, 3 partly) and whether it is chosen.
''' </summary>
Public Class TableauLibra
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Numero As Integer
    Public Property Code_formulation As String
    Public Property Formule As String
    Public Property ListeNutriments As List(Of Nutriment)
    Public Property IsEnabled As Boolean

    Private _couleur As Integer
    Public Property Couleur As Integer
        Get
            Return _couleur
        End Get
        Set(ByVal value As Integer)
            _couleur = value
            OnPropertyChanged("Couleur")
        End Set
    End Property

    Private _ok As Boolean
    Public Property Ok As Boolean
        Get
            Return _ok
        End Get
        Set(ByVal value As Boolean)
            _ok = value
            OnPropertyChanged("Ok")
        End Set
    End Property

    ''' <summary>Copies the origin's values; the nutrient list is shared.</summary>
    Public Sub CopyFrom(ByVal origin As TableauLibra)
        If IsNothing(origin) Then Exit Sub
        Numero = origin.Numero
        Code_formulation = origin.Code_formulation
        Formule = origin.Formule
        ListeNutriments = origin.ListeNutriments
        IsEnabled = origin.IsEnabled
        Couleur = origin.Couleur
        Ok = origin.Ok
    End Sub
End Class
