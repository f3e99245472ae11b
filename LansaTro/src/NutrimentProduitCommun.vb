''' <summary>
''' What the nutrient rows of every product level share, so a product is copied from one level to
''' another (TransfertProduit) without knowing either table.
''' </summary>
Public MustInherit Class NutrimentProduitCommun
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride Sub SetCodeProduit(ByVal codeProduit As Integer)
    Public MustOverride Sub SetCodeEntite()
    Public MustOverride Property Code_nutriment() As Integer
    Public MustOverride Property Valeur() As Nullable(Of Single)
    Public MustOverride Property Valeur_precedente() As Nullable(Of Single)
    Public MustOverride Property Gere_par() As String
    Public MustOverride Property Statut() As Nullable(Of Byte)

    Public Overridable Property NutrimentX() As Nutriment
    Public Overridable Property Ms() As Boolean

End Class
